' Stand-in for the in-house framework Tortalix.Standard, which is not available.
' Only the members that src/ calls are declared here, written from their callers.
Option Strict On
Option Compare Binary

Imports System.Runtime.CompilerServices

Namespace Tortalix.Standard

    ''' <summary>Common helper functions, called unqualified through Imports Tortalix.Standard.</summary>
    Public Module CommonFunctions

        ''' <summary>The command-line arguments without the program path (element 0).</summary>
        Public Function GetCommandLineParameter() As String()
            Dim all As String() = Environment.GetCommandLineArgs()
            If all Is Nothing OrElse all.Length = 0 Then
                Return New String() {}
            End If
            Dim result(all.Length - 2) As String
            Array.Copy(all, 1, result, 0, all.Length - 1)
            Return result
        End Function

        ''' <summary>Like String.Substring (0-based start) but never throws: the range is clipped.</summary>
        Public Function Substring(value As String, startIndex As Integer) As String
            If value Is Nothing Then Return String.Empty
            Return Substring(value, startIndex, value.Length)
        End Function

        ''' <summary>Like String.Substring (0-based start) but never throws: the range is clipped,
        ''' and "" is returned when the start is past the end or the value is Nothing.</summary>
        Public Function Substring(value As String, startIndex As Integer, length As Integer) As String
            If value Is Nothing Then Return String.Empty
            If startIndex < 0 Then startIndex = 0
            If startIndex >= value.Length OrElse length <= 0 Then Return String.Empty
            If length > value.Length - startIndex Then length = value.Length - startIndex
            Return value.Substring(startIndex, length)
        End Function

        ''' <summary>True when value equals any of values (VB string equality: Nothing equals "").</summary>
        <Extension()>
        Public Function MatchingValues(value As String, ParamArray values() As String) As Boolean
            If values Is Nothing Then Return False
            For Each candidate As String In values
                If value = candidate Then Return True
            Next
            Return False
        End Function

        ''' <summary>True for Nothing and DBNull.</summary>
        Public Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

    End Module

    ''' <summary>Tolerant conversions.</summary>
    Public NotInheritable Class Parse

        Private Sub New()
        End Sub

        ''' <summary>"" for Nothing or DBNull, otherwise value.ToString.
        ''' The meaning of the flag is unknown; every caller passes False, and it is not used.</summary>
        Public Overloads Shared Function ToString(value As Object, flag As Boolean) As String
            If CommonFunctions.IsNull(value) Then Return String.Empty
            Return value.ToString()
        End Function

        ''' <summary>The value as Integer (rounded like CInt), or 0 when it cannot be converted.
        ''' The meaning of the flag is unknown; every caller passes False, and it is not used.</summary>
        Public Shared Function ToInteger(value As Object, flag As Boolean) As Integer
            If CommonFunctions.IsNull(value) Then Return 0
            Try
                Return CInt(value)
            Catch ex As Exception
                Return 0
            End Try
        End Function

    End Class

    ''' <summary>The signed-in user.</summary>
    Public NotInheritable Class UserInfo

        Private Sub New()
        End Sub

        ''' <summary>The account id, set by the sign-in (Robin.Common's Authenticator).</summary>
        Public Shared Property AccountId As String = String.Empty

    End Class

End Namespace
