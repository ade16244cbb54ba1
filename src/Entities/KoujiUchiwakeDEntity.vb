Namespace Entities
''' <summary>
''' One detailed work item. Text fields start as String.Empty, except KeihiKubun, which starts as
''' the string "0". Numeric fields, including the five block numbers, default to 0. KadouKubun1 is a
''' Decimal, while KadouKubun2 to 4 are Integers. This class has the same members and defaults as
''' KoujiUchiwakeKEntity.
''' </summary>
Public Class KoujiUchiwakeDEntity

#Region "Properties"
    ''' <summary>
    '''契約ID
    ''' </summary>
    Friend ReadOnly Property ContractId As String
        Get
            ' ContractId cannot be set. Each read takes it from My.User.CurrentPrincipal, which in
            ' Windows Forms is the principal of the current thread. The same record read on
            ' another thread can therefore report a different contract.
            Dim prin As Robin.Common.Security.UserPrincipal = CType(My.User.CurrentPrincipal, Robin.Common.Security.UserPrincipal)
            ' This throws InvalidCastException when the principal is not a UserPrincipal, and
            ' NullReferenceException when the principal is Nothing.
            Return prin.ContractId
        End Get
    End Property

    ''' <summary>
    ''' 作業区分
    ''' </summary>
    Friend Property WorkKubun As String = String.Empty

    ''' <summary>
    ''' type番号
    ''' </summary>
    Friend Property TypeNumber As String = String.Empty

    ''' <summary>
    ''' 工事記号
    ''' </summary>
    Friend Property KoujiNumber As String = String.Empty

    ''' <summary>
    '''番号
    ''' </summary>
    Friend Property Number As Integer

    ''' <summary>
    ''' ブロック番号1
    ''' </summary>
    Friend Property BlockNumber1 As Integer

    ''' <summary>
    ''' ブロック番号2
    ''' </summary>
    Friend Property BlockNumber2 As Integer

    ''' <summary>
    ''' ブロック番号3
    ''' </summary>
    Friend Property BlockNumber3 As Integer

    ''' <summary>
    ''' ブロック番号4
    ''' </summary>
    Friend Property BlockNumber4 As Integer

    ''' <summary>
    ''' ブロック番号5
    ''' </summary>
    Friend Property BlockNumber5 As Integer

    ''' <summary>
    ''' 明細NO（工事区分）
    ''' </summary>
    Friend Property MeisaiNumber As Integer

    ''' <summary>
    ''' 工種NO.
    ''' </summary>
    Friend Property KousyuNumber As Integer

    ''' <summary>
    ''' 種別番号
    ''' </summary>
    Friend Property SyubetsuNumber As String = String.Empty

    ''' <summary>
    ''' 名称
    ''' </summary>
    Friend Property Meisyo As String = String.Empty

    ''' <summary>
    ''' 規格
    ''' </summary>
    Friend Property Kikaku As String = String.Empty

    ''' <summary>
    ''' 摘要1
    ''' </summary>
    Friend Property Tekiyo1 As String = String.Empty

    ''' <summary>
    ''' 摘要2
    ''' </summary>
    Friend Property Tekiyo2 As String = String.Empty

    ''' <summary>
    ''' 数量1
    ''' </summary>
    Friend Property Suryo1 As Double

    ''' <summary>
    ''' 数量2
    ''' </summary>
    Friend Property Suryo2 As Double

    ''' <summary>
    ''' 単位コード
    ''' </summary>
    Friend Property TaniCode As String = String.Empty

    ''' <summary>
    ''' 単位名
    ''' </summary>
    Friend Property TaniName As String = String.Empty

    ''' <summary>
    ''' 計上率
    ''' </summary>
    Friend Property KeijyoRitsu As Double

    ''' <summary>
    ''' 労務費率
    ''' </summary>
    Friend Property Roumu As Double

    ''' <summary>
    ''' 鋼材費率
    ''' </summary>
    Friend Property KeihiKubun As String = CStr(0)

    ''' <summary>
    ''' 稼動区分1
    ''' </summary>
    Friend Property KadouKubun1 As Decimal

    ''' <summary>
    ''' 稼動区分2
    ''' </summary>
    Friend Property KadouKubun2 As Integer

    ''' <summary>
    ''' 稼動区分3
    ''' </summary>
    Friend Property KadouKubun3 As Integer

    ''' <summary>
    ''' 稼動区分4
    ''' </summary>
    Friend Property KadouKubun4 As Integer

    ''' <summary>
    ''' 地区コード
    ''' </summary>
    Friend Property TikuCode As String = String.Empty

    ''' <summary>
    ''' 単価適用日
    ''' </summary>
    Friend Property TankaTekiyoubi As String = String.Empty

    ''' <summary>
    ''' 備考1
    ''' </summary>
    Friend Property Bikou1 As String = String.Empty

    ''' <summary>
    ''' 備考2
    ''' </summary>
    Friend Property Bikou2 As String = String.Empty

    ''' <summary>
    ''' 備考3
    ''' </summary>
    Friend Property Bikou3 As String = String.Empty

    ''' <summary>
    ''' 備考4
    ''' </summary>
    Friend Property Bikou4 As String = String.Empty

    ''' <summary>
    ''' INSERT日付
    ''' </summary>
    Friend Property InsertDate As String = String.Empty

    ''' <summary>
    ''' INSERT者ID
    ''' </summary>
    Friend Property InsertId As String = String.Empty

    ''' <summary>
    ''' UPDATE日付
    ''' </summary>
    Friend Property UpdateDate As String = String.Empty

    ''' <summary>
    ''' UPDATE者ID
    ''' </summary>
    Friend Property UpdateId As String = String.Empty

    ''' <summary>
    ''' 新構造フラグ
    ''' </summary>
    Friend Property NewStructureFlag As String = String.Empty

#End Region

End Class
End Namespace
