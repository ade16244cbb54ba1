' Holds one record of values as assembly-only auto-properties with no logic of its own. Every
' field is preset, so a new instance has no null strings: strings start empty, numbers at zero,
' the Boolean at False, and the nullable creation stamp at that instance's construction time.
' Callers in the same assembly fill and read the fields.
Namespace Entities
''' <summary>
''' Rates, prices and flags kept as String stay as text here, so any conversion to numbers falls to
''' the code that reads them.
''' </summary>
Public Class PdfImportEntity
    ''' <summary>見積区分</summary>
    Friend Property EstimateDivision As String = String.Empty
    ''' <summary>種番号</summary>
    Friend Property TypeNumber As String = String.Empty
    ''' <summary>発注機関コード</summary>
    Friend Property ContractingAgencyCode As String = String.Empty
    ''' <summary>対象年月 </summary>
    Friend Property TargetDate As String = String.Empty
    ''' <summary>工種名</summary>
    Friend Property KindOfConstructionName As String = String.Empty
    ''' <summary>積算の工事コード</summary>
    Friend Property KoujiNbr As Int32 = 0
    ''' <summary>工事名</summary>
    Friend Property KoujiName As String = String.Empty
    ''' <summary>工事場所</summary>
    Friend Property KoujiBasyo As String = String.Empty
    ''' <summary>発注者</summary>
    Friend Property Hatyu As Int32 = 0
    ''' <summary>施工区分</summary>
    Friend Property Kurai As Int32 = 0
    ''' <summary>工種取得用</summary>
    Friend Property KousyuNbr As Int32 = 0
    ''' <summary>
    ''' These Int32 settings have no summaries; their default of zero cannot be told apart from a
    ''' value that was set to zero.
    ''' </summary>
    Friend Property KeihiRitsu As Int32 = 0
    Friend Property Tikuhosei As Int32 = 0
    Friend Property ImageUp As Int32 = 0
    Friend Property Jikihosei As Int32 = 0
    Friend Property Takasa As Int32 = 0
    ''' <summary>
    ''' The only Boolean in the record, starting False.
    ''' </summary>
    Friend Property KaijyoHosei As Boolean = False
    Friend Property Maebarai As Int32 = 0
    Friend Property Hosyou As Int32 = 0
    ''' <summary>工事区分</summary>
    Friend Property KoujiKbn As Int32 = 0
    ''' <summary>積算の地区コード</summary>
    Friend Property TikuCode As Int32 = 0
    ''' <summary>
    ''' A pair of Int32 values with no summaries, both zero until set.
    ''' </summary>
    Friend Property TanTekYmd As Int32 = 0
    Friend Property TanTekYmd2 As Int32 = 0
    ''' <summary>作成日</summary>
    Friend Property Sakusei As DateTime? = DateTime.Now
    ''' <summary>消費税</summary>
    Friend Property ShoHiZei As Int32 = 0
    ''' <summary>共通仮設費の補正率変更前</summary>
    Friend Property KyoHosei As String = String.Empty
    ''' <summary>
    ''' Sits with the pre-change rate strings; its counterpart ending in 2 sits with the post-change
    ''' ones.
    ''' </summary>
    Friend Property ImgHosei As String = String.Empty
    ''' <summary>現場管理費の補正率変更前</summary>
    Friend Property GenHosei As String = String.Empty
    ''' <summary>一般管理費の補正率変更前</summary>
    Friend Property IpnHosei As String = String.Empty
    ''' <summary>工事施工規模別　施工単位当り工事完成時　工事価格変更前</summary>
    Friend Property Koujikakaku As String = String.Empty
    ''' <summary>共通仮設費の補正率変更後</summary>
    Friend Property KyoHosei2 As String = String.Empty
    ''' <summary>
    ''' Each field ending in 2 mirrors the unsuffixed field of the same name, and both sets start
    ''' empty.
    ''' </summary>
    Friend Property ImgHosei2 As String = String.Empty
    ''' <summary>現場管理費の補正率変更後</summary>
    Friend Property GenHosei2 As String = String.Empty
    ''' <summary>一般管理費の補正率変更後</summary>
    Friend Property IpnHosei2 As String = String.Empty
    ''' <summary>工事施工規模別　施工単位当り工事完成時　工事価格変更後</summary>
    Friend Property Koujikakaku2 As String = String.Empty
    ''' <summary>
    ''' Uses the First/Change suffix pair, as the ICT flags do, rather than the suffix 2 used by the
    ''' rate fields above.
    ''' </summary>
    Friend Property HotsummerRateFirst As String = String.Empty
    Friend Property HotsummerRateChange As String = String.Empty
    ''' <summary>予定金額</summary>
    Friend Property Yoteikingaku1 As Int64 = 0
    ''' <summary>
    ''' Kept as Int64 like the amount above it, so values beyond the Int32 limit of 2,147,483,647
    ''' still fit.
    ''' </summary>
    Friend Property Rakusatukingaku1 As Int64 = 0
    ''' <summary>備考</summary>
    Friend Property Bikou As String = String.Empty
    ''' <summary>
    ''' Flag kept as String, empty until set, unlike the Boolean field above.
    ''' </summary>
    Friend Property ShukyuFlag As String = String.Empty
    Friend Property ShukyuFlag2 As String = String.Empty
    ''' <summary>生産性向上の年月日</summary>
    Friend Property ProductivityYears As Int32 = 0
    ''' <summary>生産性向上の費用</summary>
    Friend Property CostsYears As Int32 = 0
    ''' <summary>生産性向上の機械</summary>
    Friend Property MachineYears As Int32 = 0
    ''' <summary>都道府県コード</summary>
    Friend Property PrefecturesCode As String = String.Empty
    ''' <summary>登録日</summary>
    Friend Property InsertDate As String = String.Empty
    ''' <summary>登録者</summary>
    Friend Property InsertId As String = String.Empty
    ''' <summary>更新日</summary>
    Friend Property UpdateDate As String = String.Empty
    ''' <summary>更新者</summary>
    Friend Property UpdateId As String = String.Empty
    ''' <summary>ICT工事対応型建設機械の使用</summary>
    Friend Property IctFlagFirst As String = String.Empty
    ''' <summary>ICT工事対応型建設機械の使用(変更後)</summary>
    Friend Property IctFlagChange As String = String.Empty
End Class
End Namespace
