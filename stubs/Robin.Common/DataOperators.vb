' Stands in for the suite's common library Robin.Common (not available): only what
' RobinPDFImporter uses. The master is the table ma_unit_cost_effective_date of src/schema.sql.

Option Explicit On
Option Strict On

Imports System.Data
Imports Tortalix.Standard.BaseClass.DataOperation

Namespace Robin.Common.DataOperators

    ''' <summary>Reads the unit-cost effective-date master.</summary>
    Public Class UnitCostEffectiveDateMasterDataOperator
        Inherits DataOperator

        Public Sub New(connectionName As String)
            MyBase.New(connectionName)
        End Sub

        ''' <summary>
        ''' Returns anno_domini_date, ad_publications_date and years of every row, in ascending
        ''' anno_domini_date order. The program always passes (0, "", "", ""); the arguments are
        ''' kept for the signature and not used as filters.
        ''' </summary>
        Public Function GetUnitCostEffectiveDateMasterData(arg1 As Integer, arg2 As String, arg3 As String, arg4 As String) As DataTable
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText =
                "Select anno_domini_date, ad_publications_date, years " &
                "From ma_unit_cost_effective_date " &
                "Order by anno_domini_date, id"
            Me.SelectCommand.Parameters.Clear()

            Dim table As New DataTable
            Me.Fill(table)
            Return table
        End Function

    End Class

End Namespace
