' Stands in for the suite's common library Robin.Common (not available): only what
' RobinPDFImporter uses. The settings are read from appSettings in the exe's App.config.

Option Explicit On
Option Strict On

Imports System.Configuration

Namespace Robin.Common

    ''' <summary>Environment settings of the installation.</summary>
    Public NotInheritable Class RobinEnvironment

        Private Sub New()
        End Sub

        ''' <summary>True in the verification (staging) environment; appSettings "IsVerifyEnvironment".
        ''' The name is spelt as the program uses it.</summary>
        Public Shared ReadOnly Property IsVerifyEnvionment As Boolean
            Get
                Dim value As Boolean = False
                If Not Boolean.TryParse(ConfigurationManager.AppSettings("IsVerifyEnvironment"), value) Then
                    value = False
                End If
                Return value
            End Get
        End Property

        ''' <summary>Prefecture code of the installation; appSettings "BasePrefecturesCode".</summary>
        Public Shared ReadOnly Property BasePrefecturesCode As String
            Get
                Return ConfigurationManager.AppSettings("BasePrefecturesCode")
            End Get
        End Property

        ''' <summary>Default area code; appSettings "BaseAreaCode".</summary>
        Public Shared ReadOnly Property BaseAreaCode As String
            Get
                Return ConfigurationManager.AppSettings("BaseAreaCode")
            End Get
        End Property

    End Class

End Namespace
