Namespace Entities
''' <summary>
''' One row of a unit price list. Strings default to String.Empty and numbers to 0. Tanka is a
''' Double here, while the cost breakdown lines hold Tanka as a Decimal. The shared code is named
''' common_code in this record and CommonCode in the others.
''' </summary>
Public Class KoujiTankaIchiranEntity

#Region "Properties"
    ''' <summary>
    '''契約ID
    ''' </summary>
    Friend ReadOnly Property ContractId As String
        Get
            ' Resolved on every read and never cached. It throws InvalidCastException unless the
            ' current principal is a UserPrincipal.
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
    ''' 単価コード
    ''' </summary>
    Friend Property TankaCode As String = String.Empty

    ''' <summary>
    ''' 共通コード
    ''' </summary>
    Friend Property common_code As String = String.Empty

    ''' <summary>
    ''' 名称
    ''' </summary>
    Friend Property Meisyo As String = String.Empty

    ''' <summary>
    ''' 規格1
    ''' </summary>
    Friend Property Kikaku1 As String = String.Empty

    ''' <summary>
    ''' 規格2
    ''' </summary>
    Friend Property Kikaku2 As String = String.Empty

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
    Friend Property Tanka As Double

    ''' <summary>
    ''' 特殊集計
    ''' </summary>
    Friend Property TokusyuSyukei As String = String.Empty

    ''' <summary>
    ''' 集計区分
    ''' </summary>
    Friend Property SyukeiKbn As String = String.Empty

    ''' <summary>
    ''' 備考
    ''' </summary>
    Friend Property Bikou As String = String.Empty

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
