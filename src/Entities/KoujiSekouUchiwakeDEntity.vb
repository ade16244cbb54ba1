Namespace Entities
''' <summary>
''' One cost breakdown line read from an estimate PDF. Text fields start as String.Empty and numbers
''' as 0, so a field the import never set reads as empty or zero rather than Nothing. Kingaku is not
''' worked out here from Suryo and Tanka; each holds whatever value is assigned.
''' </summary>
Public Class KoujiSekouUchiwakeDEntity

#Region "Properties"
    ''' <summary>
    '''契約ID
    ''' </summary>
    Friend ReadOnly Property ContractId As String
        Get
            ' ContractId is never stored in the record. It is read from the current principal on
            ' every access, so it follows whoever is signed in at the time of the read.
            Dim prin As Robin.Common.Security.UserPrincipal = CType(My.User.CurrentPrincipal, Robin.Common.Security.UserPrincipal)
            ' CType throws InvalidCastException if the principal is not a UserPrincipal. If the
            ' principal is Nothing, this line throws NullReferenceException.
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
    ''' 工事区分
    ''' </summary>
    Friend Property KoujiMeisaiNumber As Integer

    ''' <summary>
    ''' 工事NO_SubID
    ''' </summary>
    Friend Property KoujiMeisaiNumberSubID As Integer

    ''' <summary>
    ''' 行番号
    ''' </summary>
    Friend Property MeisaiGyoNumber As Integer

    ''' <summary>
    ''' 内訳No.
    ''' </summary>
    Friend Property UchiwakeNumber As String = String.Empty

    ''' <summary>
    ''' 共通コード
    ''' </summary>
    Friend Property CommonCode As String = String.Empty

    ''' <summary>
    ''' 名称
    ''' </summary>
    Friend Property Meisyo As String = String.Empty

    ''' <summary>
    ''' 規格
    ''' </summary>
    Friend Property Kikaku As String = String.Empty

    ''' <summary>
    ''' 摘要
    ''' </summary>
    Friend Property Tekiyo As String = String.Empty

    ''' <summary>
    ''' 数量
    ''' </summary>
    Friend Property Suryo As Double

    ''' <summary>
    ''' 単位コード
    ''' </summary>
    Friend Property TaniCode As String = String.Empty

    ''' <summary>
    ''' 単位コード名
    ''' </summary>
    Friend Property TaniName As String = String.Empty

    ''' <summary>
    ''' 単価
    ''' </summary>
    Friend Property Tanka As Decimal

    ''' <summary>
    ''' 金額
    ''' </summary>
    Friend Property Kingaku As Decimal

    ''' <summary>
    ''' 構成比
    ''' </summary>
    Friend Property Kouseihi As Double

    ''' <summary>
    ''' 名称（東京）
    ''' </summary>
    Friend Property MeisyoTokyo As String = String.Empty

    ''' <summary>
    ''' 規格（東京）
    ''' </summary>
    Friend Property KikakuTokyo As String = String.Empty

    ''' <summary>
    ''' 摘要（東京）
    ''' </summary>
    Friend Property TekiyoTokyo As String = String.Empty

    ''' <summary>
    ''' 単価（東京）
    ''' </summary>
    Friend Property TankaTokyo As Decimal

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
    ''' 雑費補正
    ''' </summary>
    Friend Property ZappiHosei As String = String.Empty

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

#End Region

End Class
End Namespace
