' Stands in for the suite's common library Robin.Common (not available): only what
' RobinPDFImporter uses. The suite's sign-in service is not rebuilt; Authenticator is a plain
' stand-in that signs the given account in.

Option Explicit On
Option Strict On

Imports System.Configuration
Imports System.Security.Principal
Imports System.Threading

Namespace Robin.Common.Security

    ''' <summary>The signed-in user, with the contract id the program writes to contract_id.</summary>
    Public Class UserPrincipal
        Implements IPrincipal

        Private ReadOnly _identity As IIdentity
        Private ReadOnly _contractId As String

        Public Sub New(accountId As String, contractId As String)
            _identity = New GenericIdentity(accountId)
            _contractId = contractId
        End Sub

        Public ReadOnly Property ContractId As String
            Get
                Return _contractId
            End Get
        End Property

        Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
            Get
                Return _identity
            End Get
        End Property

        Public Function IsInRole(role As String) As Boolean Implements IPrincipal.IsInRole
            Return False
        End Function

    End Class

    ''' <summary>Signs an account in for a batch run.</summary>
    Public Class Authenticator

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Refuses an account that is Nothing, empty or only white space. Otherwise installs a
        ''' UserPrincipal (contract id from appSettings "ContractId") as the thread principal, which
        ''' My.User.CurrentPrincipal reads, sets UserInfo.AccountId and returns True.
        ''' </summary>
        Public Function BatchAuthenticate(accountId As String) As Boolean
            If String.IsNullOrWhiteSpace(accountId) Then
                Tortalix.Standard.Logging.Logger.WriteError("認証に失敗しました。アカウントが指定されていません。")
                Return False
            End If

            Dim contractId As String = ConfigurationManager.AppSettings("ContractId")
            Thread.CurrentPrincipal = New UserPrincipal(accountId, contractId)
            Tortalix.Standard.UserInfo.AccountId = accountId
            Return True
        End Function

    End Class

End Namespace
