' Runs post-import corrections on the work tables inside one transaction on a "local" data
' operator. Unit-code fields are updated first, then cost details and the tanka common code, then
' area codes. Area-code rows are fetched by the base prefecture code, with a second query if the
' first finds nothing, and each construction number's code is written to three work tables. Any
' failure logs the error, rolls back everything and rethrows.
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Utilities
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.Common
Imports Robin.PDFImporter.Batch
Imports Robin.PDFImporter.DataOperators

Namespace Batch

    Public Class UpdateFunctionAfterImport

        Dim _constructioNumbers() As String = Nothing

        ''' <summary>
        ''' With no arguments, the empty array is grown to one element holding the default
        ''' construction number, so the stored array is never empty.
        ''' </summary>
        Public Sub New(ByVal ParamArray constructionNumbers() As String)
            If constructionNumbers.Count = 0 Then
                ReDim Preserve constructionNumbers(0)
                constructionNumbers(0) = Definition.PDFImportDefinition.ConstrunctionNumber
            End If
            _constructioNumbers = constructionNumbers
        End Sub
        ''' <summary>
        ''' Update data for import table
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UpdateImportTables()
            Try
                Using dop As New UpdateFunctionAfterImportDataOperator("local")
                    ' The transaction opens before any update so the whole sequence commits or
                    ' rolls back as one unit.
                    dop.BeginTransaction()
                    Try
                        dop.UpdateUnitCodeField("wk_kj_uchiwake_d")
                        dop.UpdateUnitCodeField("wk_kj_uchiwake_k")
                        dop.UpdateUnitCodeField("wk_kj_sekouchiwake")
                        dop.UpdateUnitCodeField("wk_kj_sekouchiwake_d")
                        dop.UpdateUnitCodeField("wk_kj_tanka_ichiran")
                        dop.UpdateConstructionCostDetails("wk_kj_uchiwake_d")
                        dop.UpdateConstructionCostDetails("wk_kj_uchiwake_k")
                        dop.UpdateTankaichiranCommonCode()
                        ' Area codes run last, on the same operator and inside the same
                        ' transaction as the field updates.
                        UpdateAreaCode(dop)
                        dop.Commit()
                    Catch ex As Exception
                        Logger.WriteError(ex)
                        ' Rollback comes before the bare Throw, so the caller gets the original
                        ' exception with nothing committed.
                        dop.Rollback()
                        Throw
                    End Try
                End Using
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Update area_cdA and area_cdB
        ''' </summary>
        ''' <param name="dop"></param>
        ''' <remarks></remarks>
        Private Sub UpdateAreaCode(ByRef dop As UpdateFunctionAfterImportDataOperator)
            Dim rowData As System.Data.DataTable = Nothing
            Dim constructionNumber As String = String.Empty
            Try
                'Get data by parameters
                rowData = GetAreaNullDataFromConstructionHeader(dop)
                ' A null or empty result means there are no rows to fix, and no table is touched.
                If CommonFunctions.IsNull(rowData) OrElse rowData.Rows.Count <= 0 Then Exit Sub

                For Each row As System.Data.DataRow In rowData.Rows
                    ' Only a construction number equal to the previous row's is skipped, so
                    ' repeats count only when adjacent: rows A,A,B update A once, while A,B,A
                    ' update A twice.
                    If row("kouji_nbr").Equals(constructionNumber) Then Continue For

                    Dim tiku_code As String = Parse.ToString(row("tiku_code"), False).Trim
                    Dim AreaFlg As Boolean = False
                    ' The flag looks at the total row count, not distinct numbers, so two rows for
                    ' one construction still switch to the base area code.
                    If rowData.Rows.Count > 1 Then
                        AreaFlg = True
                    End If
                    UpdateAreaCodeData(dop, row, AreaFlg)

                    constructionNumber = row("kouji_nbr")
                Next

            Catch ex As Exception
                Throw
            Finally
                ' The table is disposed whether the loop finishes or throws.
                If Not CommonFunctions.IsNull(rowData) Then rowData.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Get data from contruction header
        ''' </summary>
        ''' <param name="dop"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetAreaNullDataFromConstructionHeader(ByRef dop As UpdateFunctionAfterImportDataOperator) As System.Data.DataTable
            Dim dt As System.Data.DataTable = Nothing
            Try
                ' The query runs with False first and is retried with True only when it returns
                ' nothing. The result may still be null or empty, and the caller checks for that.
                dt = dop.GetAreaCodeData(RobinEnvironment.BasePrefecturesCode, False)
                If CommonFunctions.IsNull(dt) OrElse dt.Rows.Count = 0 Then
                    dt = dop.GetAreaCodeData(RobinEnvironment.BasePrefecturesCode, True)
                End If
                Return dt
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Update data
        ''' </summary>
        ''' <param name="dop">data oparator</param>
        ''' <param name="row">data row</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function UpdateAreaCodeData(ByRef dop As UpdateFunctionAfterImportDataOperator, ByVal row As System.Data.DataRow, ByRef AreaFlg As Boolean) As Boolean
            UpdateAreaCodeData = False
            Try
                Dim kouji_nbr As String = Parse.ToString(row("kouji_nbr"), False).Trim
                Dim tiku_code As String = Parse.ToString(row("tiku_code"), False).Trim

                ' For example, with three rows returned every construction gets BaseAreaCode,
                ' while a single row keeps its own trimmed tiku_code.
                If AreaFlg Then
                    tiku_code = RobinEnvironment.BaseAreaCode
                End If
                ' The same construction number and code are written to the header table and both
                ' breakdown tables.
                dop.UpdateAreaCode(String.Format("wk_{0}", "kj_kouji_h"), kouji_nbr, tiku_code)
                dop.UpdateAreaCode(String.Format("wk_{0}", "kj_uchiwake_d"), kouji_nbr, tiku_code)
                dop.UpdateAreaCode(String.Format("wk_{0}", "kj_uchiwake_k"), kouji_nbr, tiku_code)

                UpdateAreaCodeData = True

            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class

End Namespace
