' Stand-in for the in-house framework Tortalix.Standard, which is not available.
' Only the members that src/ calls are declared here, written from their callers.
Option Strict On

Namespace Tortalix.Standard.Data

    ''' <summary>Declared type of a parameter. It is only recorded: values are sent as they are held.</summary>
    Public Enum DbDataType
        [Char]
        VarChar
        NVarChar
        Int
        Real
        Money
    End Enum

    ''' <summary>One named parameter of a DatabaseCommand.</summary>
    Public Class DatabaseParameter

        Public Sub New(parameterName As String, dataType As DbDataType)
            Me.ParameterName = parameterName
            Me.DataType = dataType
        End Sub

        Public Property ParameterName As String
        Public Property DataType As DbDataType
        Public Property Value As Object

    End Class

    ''' <summary>An SQL command: its text and its parameters.</summary>
    Public Class DatabaseCommand

        Private ReadOnly _parameters As New List(Of DatabaseParameter)

        Public Property CommandType As System.Data.CommandType = System.Data.CommandType.Text
        Public Property CommandText As String = String.Empty

        Public ReadOnly Property Parameters As List(Of DatabaseParameter)
            Get
                Return _parameters
            End Get
        End Property

    End Class

End Namespace
