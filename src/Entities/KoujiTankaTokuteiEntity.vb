Namespace Entities
''' <summary>
''' One item-specific setting. SettingValue is kept as text for every setting. Sequence, SettingId,
''' KoujiMeisaiNumber and KoujiMeisaiNumberSubID default to 0, so an unset value looks the same as a
''' real 0.
''' </summary>
Public Class KoujiTankaTokuteiEntity

#Region "Properties"
    ''' <summary>
    '''契約ID
    ''' </summary>
    Friend ReadOnly Property ContractId As String
        Get
            ' Nothing is stored here. Each read casts the current principal to UserPrincipal, and
            ' the cast throws InvalidCastException for any other principal type.
            Dim prin As Robin.Common.Security.UserPrincipal = CType(My.User.CurrentPrincipal, Robin.Common.Security.UserPrincipal)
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
    ''' 内訳No.
    ''' </summary>
    Friend Property UchiwakeNumber As String = String.Empty

    ''' <summary>
    ''' シーケンス
    ''' </summary>
    Friend Property Sequence As Integer

    ''' <summary>
    ''' 共通コード
    ''' </summary>
    Friend Property CommonCode As String = String.Empty

    ''' <summary>
    ''' ローカルコード
    ''' </summary>
    Friend Property LocalCode As String = String.Empty

    ''' <summary>
    ''' タイプID
    ''' </summary>
    Friend Property TypeId As String = String.Empty

    ''' <summary>
    ''' タイプ名称
    ''' </summary>
    Friend Property TypeName As String = String.Empty

    ''' <summary>
    ''' 設定ID
    ''' </summary>
    Friend Property SettingId As Integer

    ''' <summary>
    ''' 設定名称
    ''' </summary>
    Friend Property SettingName As String = String.Empty

    ''' <summary>
    ''' 設定値
    ''' </summary>
    Friend Property SettingValue As String = String.Empty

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
