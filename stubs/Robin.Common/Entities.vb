' Stands in for the suite's common library Robin.Common (not available): only what
' RobinPDFImporter uses.

Option Explicit On
Option Strict On

Namespace Robin.Common.Entities

    ''' <summary>Code master entity; the program only creates it.</summary>
    Public Class CodeDataEntity

        Public Sub New()
        End Sub

    End Class

    ''' <summary>Unit-cost effective-date entity; the program only sets JapanesePublicationDate.</summary>
    Public Class UnitCostEffectiveDateEntity

        Public Sub New()
        End Sub

        ''' <summary>Japanese-era year and month, e.g. "令和03年04月".</summary>
        Public Property JapanesePublicationDate As String

    End Class

End Namespace
