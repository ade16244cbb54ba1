' Runs SQL fix-ups on imported work tables and looks up missing area codes. Every public method
' follows one pattern: it writes the command type and text into the inherited UpdateCommand or
' SelectCommand, resets the parameters, and runs UpdateData or Fill. On failure it logs the
' exception with the command and rethrows. Table names come from the caller and are checked by
' ValidateTableName before they go into the SQL text; other values are passed as parameters.
' FillAreaCode and GetAreaCodeData return rows that pair kouji_nbr with an area code, the same two
' values that UpdateAreaCode takes.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Text.RegularExpressions
Imports Tortalix.Standard.BaseClass.DataOperation
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Entities

Namespace DataOperators
	''' <summary>
	''' Every call overwrites the text and parameters of the shared inherited commands, so two calls
	''' on one instance must not overlap.
	''' </summary>
	Public Class UpdateFunctionAfterImportDataOperator
		Inherits DataOperator

		''' <summary> デフォルトコンストラクタ </summary>
		''' <remarks> SQL文のログ記録は行わない設定 </remarks>
		Friend Sub New()
			Me.IsRecordToLog = False
		End Sub
		''' <summary> コンストラクタ </summary>
		''' <remarks> SQL文のログ記録は行わない設定 </remarks>
		Friend Sub New(connectionName As String)
			MyBase.New(connectionName)
			Me.IsRecordToLog = False
		End Sub

		''' <summary> コンストラクタ </summary>
		''' <remarks> SQL文のログ記録は行わない設定 </remarks>
		Friend Sub New(config As System.Configuration.ConnectionStringSettings)
			MyBase.New(config)
			Me.IsRecordToLog = False
		End Sub

		''' <summary> コピーコンストラクタ </summary>
		''' <param name="source">コピー元</param>
		''' <remarks> SQL文のログ記録は行わない設定 </remarks>
		Friend Sub New(source As DataOperator)
			MyBase.New(source)
			Me.IsRecordToLog = False
		End Sub

		''' <summary> テーブル名として使用できる文字列かを確認する </summary>
		''' <param name="tableName">テーブル名</param>
		''' <returns> テーブル名 </returns>
		Private Shared Function ValidateTableName(tableName As String) As String
			' The name goes into the SQL text, so it must start with a letter or underscore,
			' followed only by letters, digits, underscores or dots. For example, wk_kj_kouji_h or
			' db.table pass, while a name containing a space, quote or semicolon throws
			' ArgumentException, as does Nothing.
			If tableName Is Nothing OrElse Not Regex.IsMatch(tableName, "^[A-Za-z_][A-Za-z0-9_.]*$") Then
				Throw New ArgumentException("テーブル名が不正です。", "tableName")
			End If
			Return tableName
		End Function

#Region " 工事Ｈテーブルの単位コードを更新するクエリを実行する "

		Friend Function UpdateUnitCodeField(tableName As String) As Integer
			Me.UpdateCommand.CommandType = CommandType.Text
			' A rejected table name throws here, outside the Try, so that failure is not logged.
			Me.UpdateCommand.CommandText = GetUpdateUnitCodeFieldCommandText(tableName)
			SetUpdateUnitCodeFieldSQLParameter(Me.UpdateCommand, tableName)
			Dim result As Integer = 0
			Try
				result = Me.UpdateData()
			Catch ex As Exception
				Logger.WriteError(ex, Me.UpdateCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> UpdateUnitCodeFieldメソッドのコマンドテキストを取得 </summary>
		''' <returns> SQL文 </returns>
		''' <remarks> コマンドテキストは実行時にチェックをする </remarks>
		Private Function GetUpdateUnitCodeFieldCommandText(tableName As String) As String
			Dim builder As New StringBuilder

			builder.Append(String.Format("Update {0} t ", ValidateTableName(tableName)))
			builder.Append("	Inner join ( ")
			builder.Append("		Select mcd.code_key, mcd.name1, mcd.name2, mcd.name3, mcd.name4, mcd.name5 ")
			builder.Append("		From ma_code_data mcd ")
			builder.Append("		Where mcd.user_code = '000000000' ")
			builder.Append("		  And mcd.user_code_eda = '00' ")
			builder.Append("		  And mcd.code_id = 'ZZA01004' ")
			builder.Append("	) m On ( ")
			' Rows match when the trimmed tani_name equals any of the five name columns, so " m3 "
			' matches a name2 of "m3". Rows with no match keep their current tani_code because the
			' join is inner.
			builder.Append("	 	Trim(t.tani_name) in (m.name1, m.name2, m.name3, m.name4, m.name5) ")
			builder.Append("	) ")
			builder.Append("   Set t.tani_code = m.code_key ")

			Return builder.ToString
		End Function
		''' <summary> UpdateUnitCodeFieldメソッドのクエリパラメータを設定する </summary>
		''' <param name="command">クエリパラメータを設定するコマンド</param>
		''' <remarks> パラメータを設定後にコマンドに適用する事 </remarks>
		Private Sub SetUpdateUnitCodeFieldSQLParameter(ByRef command As DatabaseCommand, tableName As String)
			' The query has no placeholders, and clearing drops parameters left on the shared
			' command by an earlier call.
			command.Parameters.Clear()

		End Sub

#End Region
#Region " 工事Ｈテーブルの列計需要を更新する "

		Friend Function UpdateConstructionCostDetails(tableName As String) As Integer
			Me.UpdateCommand.CommandType = CommandType.Text
			Me.UpdateCommand.CommandText = GetUpdateConstructionCostDetailsCommandText(tableName)
			SetUpdateConstructionCostDetailsSQLParameter(Me.UpdateCommand, tableName)
			Dim result As Integer = 0
			Try
				result = Me.UpdateData()
			Catch ex As Exception
				Logger.WriteError(ex, Me.UpdateCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> UpdateConstructionCostDetailsメソッドのコマンドテキストを取得 </summary>
		''' <returns> SQL文 </returns>
		''' <remarks> コマンドテキストは実行時にチェックをする </remarks>
		Private Function GetUpdateConstructionCostDetailsCommandText(tableName As String) As String
			Dim builder As New StringBuilder

			builder.Append(String.Format("Update {0} Set ", ValidateTableName(tableName)))
			' Switch returns the value paired with the first true condition. So 0 becomes 1, and
			' any other value, such as 0.85, is written back unchanged; roumu is handled the same
			' way.
			builder.Append("	keijyo_ritsu = Switch( keijyo_ritsu = 0, 1, keijyo_ritsu <> 0, keijyo_ritsu), ")
			builder.Append("	roumu = Switch( roumu = 0, 1, roumu <> 0, roumu) ")
			' Only rows with kousyu_nbr 6 are changed.
			builder.Append("Where kousyu_nbr = 6")

			Return builder.ToString()
		End Function
		''' <summary> UpdateConstructionCostDetailsメソッドのクエリパラメータを設定する </summary>
		''' <param name="command">クエリパラメータを設定するコマンド</param>
		''' <remarks> パラメータを設定後にコマンドに適用する事 </remarks>
		Private Sub SetUpdateConstructionCostDetailsSQLParameter(ByRef command As DatabaseCommand, tableName As String)
			command.Parameters.Clear()

		End Sub

#End Region
#Region " 単価一覧の共通コードを書き加える「"

		Friend Function UpdateTankaichiranCommonCode() As Integer
			Me.UpdateCommand.CommandType = CommandType.Text
			Me.UpdateCommand.CommandText = GetUpdateTankaichiranCommonCodeCommandText()
			SetUpdateTankaichiranCommonCodeSQLParameter(Me.UpdateCommand)
			Dim result As Integer = 0
			Try
				result = Me.UpdateData()
			Catch ex As Exception
				Logger.WriteError(ex, Me.UpdateCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> UpdateTankaichiranCommonCodeメソッドのコマンドテキストを取得 </summary>
		''' <returns> SQL文 </returns>
		''' <remarks> コマンドテキストは実行時にチェックをする </remarks>
		Private Function GetUpdateTankaichiranCommonCodeCommandText() As String
			Dim builder As New StringBuilder

			builder.Append("Update wk_kj_tanka_ichiran Set ")
			' The code is the first 15 characters of CONCAT("UF", kouji_nbr, "|", tanka_code), with
			' tanka_code converted to narrow characters (StrConv 8). With an 8-character kouji_nbr
			' such as 10100001, the prefix takes 11 characters, so only the first 4 characters of
			' tanka_code are kept.
			builder.Append(String.Format("	common_code = Left(CONCAT('{0}', kouji_nbr, '{1}', StrConv(tanka_code,8)), {2}) ", "UF", "|", 15.ToString))
			' Only rows whose code is still an empty string are filled, so codes already set
			' survive a repeat run.
			builder.Append("WHERE common_code='' ")

			Return builder.ToString()
		End Function
		''' <summary> UpdateTankaichiranCommonCodeメソッドのクエリパラメータを設定する </summary>
		''' <param name="command">クエリパラメータを設定するコマンド</param>
		''' <remarks> パラメータを設定後にコマンドに適用する事 </remarks>
		Private Sub SetUpdateTankaichiranCommonCodeSQLParameter(ByRef command As DatabaseCommand)
			command.Parameters.Clear()

		End Sub

#End Region
#Region " 施工内訳明細、単価一覧、材料費一覧の施工.*から始まる文字をbikou3に代入し、それを削除 "

		Friend Function UpdateBreakdownListDetailToRemarkColumn() As Integer
			Me.UpdateCommand.CommandType = CommandType.Text
			Me.UpdateCommand.CommandText = GetUpdateBreakdownListDetailToRemarkColumnCommandText()
			SetUpdateBreakdownListDetailToRemarkColumnSQLParameter(Me.UpdateCommand)
			Dim result As Integer = 0
			Try
				result = Me.UpdateData()
			Catch ex As Exception
				Logger.WriteError(ex, Me.UpdateCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> UpdateBreakdownListDetailToRemarkColumnメソッドのコマンドテキストを取得 </summary>
		''' <returns> SQL文 </returns>
		''' <remarks> コマンドテキストは実行時にチェックをする </remarks>
		Private Function GetUpdateBreakdownListDetailToRemarkColumnCommandText() As String
			Dim builder As New StringBuilder
			' The bikou1 assignment below cuts the text at the first occurrence of this single
			' space.
			Dim space = Strings.Space(1)
			StrConv(space, Microsoft.VisualBasic.VbStrConv.Wide)
			builder.Append("Update wk_kj_sekouchiwake_d Set ")
			' The assignments are ordered so that each one reads columns that have not yet been
			' rewritten. bikou3 appends the old bikou2 before bikou2 is replaced, and bikou2 reads
			' bikou1 before bikou1 is cut.
			builder.Append(String.Format("	bikou3 = Iif(Instr(bikou1, '{0}')>0, bikou3 + bikou2, bikou3), ", "施工"))
			' bikou2 takes bikou1 from the first 施工 onward, with 施工, 内訳, - and 表 removed. For
			' example, "舗装工 施工内訳-表1" gives "施工内訳-表1", then "内訳-表1", then "-表1", then "表1", and
			' finally "1".
			builder.Append(String.Format("	bikou2 = Iif(Instr(bikou1, '{0}')>0, Replace(Replace(Replace(Mid(bikou1, Instr(bikou1, '{1}')),'{2}', ''), '{3}', ''), '{4}', ''), bikou2), ", "施工", "施工", "内訳", "-", "表"))
			' The condition checks only for the space, not for 施工, and there is no Where clause.
			' So every row whose bikou1 contains a space is cut, for example from "舗装工 施工内訳-表1" to
			' "舗装工".
			builder.Append(String.Format("	bikou1 = Iif(Instr(bikou1, '{0}')>0, Left(bikou1, Instr(bikou1, '{1}')-1), bikou1) ", space, space))

			Return builder.ToString()
		End Function
		''' <summary> UpdateBreakdownListDetailToRemarkColumnメソッドのクエリパラメータを設定する </summary>
		''' <param name="command">クエリパラメータを設定するコマンド</param>
		''' <remarks> パラメータを設定後にコマンドに適用する事 </remarks>
		Private Sub SetUpdateBreakdownListDetailToRemarkColumnSQLParameter(ByRef command As DatabaseCommand)
			command.Parameters.Clear()

		End Sub

#End Region
#Region " 各エリアコードを工事数分取得（抽出条件の地区マスタについて「ma_area」を使用） "

		''' <summary>
		''' When DataTableClear is set, the table is emptied first so that repeated calls do not
		''' pile up rows. The method returns the row count that Fill reports.
		''' </summary>
		Friend Function FillAreaCode(data As DataTable, prefecturesCode As String, isVagueSearch As Boolean) As Integer
			Me.SelectCommand.CommandType = CommandType.Text
			Me.SelectCommand.CommandText = GetAreaCodeCommandText(prefecturesCode, isVagueSearch)
			SetAreaCodeSQLParameter(Me.SelectCommand, prefecturesCode, isVagueSearch)
			Dim result As Integer = 0
			Try
				If data Is Nothing Then
					data = New DataTable
				ElseIf Me.DataTableClear Then
					data.Clear()
				End If
				result = Me.Fill(data)
			Catch ex As Exception
				Logger.WriteError(ex, Me.SelectCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary>
		''' AreaCodeをＤAtaTableで取得する
		''' </summary>
		Friend Function GetAreaCodeData(prefecturesCode As String, isVagueSearch As Boolean) As DataTable
			Me.SelectCommand.CommandType = CommandType.Text
			Me.SelectCommand.CommandText = GetAreaCodeCommandText(prefecturesCode, isVagueSearch)
			SetAreaCodeSQLParameter(Me.SelectCommand, prefecturesCode, isVagueSearch)
			Dim result As New DataTable
			Try
				Me.Fill(result)
			Catch ex As Exception
				Logger.WriteError(ex, Me.SelectCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> AreaCodeの件数を取得する </summary>
		''' <returns> 件数 </returns>
		Friend Function GetAreaCodeDataCount(prefecturesCode As String, isVagueSearch As Boolean) As Integer
			Dim result As Integer = 0
			Try
				' Fills a throwaway table only to obtain the row count returned by FillAreaCode.
				Dim data As New DataTable
				result = FillAreaCode(data, prefecturesCode, isVagueSearch)
				data.Dispose()
			Catch ex As Exception
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> GetAreaCodeDataメソッドのコマンドテキストを取得 </summary>
		''' <returns> SQL文 </returns>
		''' <remarks> コマンドテキストは実行時にチェックをする </remarks>
		Private Function GetAreaCodeCommandText(prefecturesCode As String, isVagueSearch As Boolean) As String
			Dim builder As New StringBuilder

			builder.Append("Select ")
			builder.Append("	h.kouji_nbr, a.area_code As tiku_code ")
			builder.Append("From ( ")
			builder.Append("	Select ")
			builder.Append("		kjh.kouji_nbr, kjh.tiku_name, kjh.tan_tek_ymd ")
			builder.Append("	From wk_kj_kouji_h kjh ")
			' Only constructions whose tiku_code is Null or an empty string are looked up.
			builder.Append("	Where kjh.tiku_code Is Null ")
			builder.Append("	   Or kjh.tiku_code = '' ")
			builder.Append("	) h Inner join ( ")
			builder.Append("	Select ")
			builder.Append("		ma.area_code, ma.area_name, ma.apply_date_start, ma.apply_date_end ")
			builder.Append("	From ma_area ma ")
			builder.Append("	Where ma.prefectures_code = ?PrefecturesCode ")
			builder.Append("	) a On ( ")
			If Not isVagueSearch Then
				' A match is an exact name match, or a match after removing '・' and trimming both
				' sides, so "中・央" matches "中央".
				builder.Append("		  (a.area_name = h.tiku_name Or Trim(Replace(a.area_name, '・','')) = Trim(Replace(h.tiku_name, '・',''))) ")
			Else
				' The area name must start with the cleaned construction name, so "港北" matches
				' "港北区". Any % or _ in tiku_name acts as a wildcard.
				builder.Append("		  Trim(Replace(a.area_name, '・','')) Like CONCAT(Trim(Replace(h.tiku_name, '・','')), '%') ")
			End If
			' Both date bounds are inclusive. A construction that matches several areas appears on
			' several rows, which the Order by keeps together.
			builder.Append("	  And a.apply_date_start <= h.tan_tek_ymd ")
			builder.Append("	  And a.apply_date_end >= h.tan_tek_ymd ")
			builder.Append("	) ")
			builder.Append("Order by h.kouji_nbr")
			Return builder.ToString
		End Function
		''' <summary> GetAreaCodeDataメソッドのクエリパラメータを設定する </summary>
		''' <param name="command">クエリパラメータを設定するコマンド</param>
		''' <remarks> パラメータを設定後にコマンドに適用する事 </remarks>
		Private Sub SetAreaCodeSQLParameter(ByRef command As DatabaseCommand, prefecturesCode As String, isVagueSearch As Boolean)
			command.Parameters.Clear()
			command.Parameters.Add(New DatabaseParameter("@PrefecturesCode", DbDataType.Char) With {.Value = prefecturesCode})
		End Sub

#End Region
#Region " 各エリアコードを 更新する"

		''' <summary> 各エリアコードを更新する </summary>
		''' <returns>Integer</returns>
		Friend Function UpdateAreaCode(tableName As String, constructionNumber As String, areaCode As String) As Integer
			' Sets tiku_code on every row of the given table that has the given kouji_nbr, and
			' returns what UpdateData reports.
			Me.UpdateCommand.CommandType = CommandType.Text
			Me.UpdateCommand.CommandText = GetUpdateAreaCodeCommandText(tableName, constructionNumber, areaCode)
			SetUpdateAreaCodeSQLParameter(Me.UpdateCommand, tableName, constructionNumber, areaCode)
			Dim result As Integer = 0
			Try
				result = Me.UpdateData()
			Catch ex As Exception
				Logger.WriteError(ex, Me.UpdateCommand)
				Throw ex
			End Try
			Return result
		End Function
		''' <summary> UpdateAreaCodeメソッドのコマンドテキストを取得 </summary>
		''' <returns> SQL文 </returns>
		''' <remarks> コマンドテキストは実行時にチェックをする </remarks>
		Private Function GetUpdateAreaCodeCommandText(tableName As String, constructionNumber As String, areaCode As String) As String
			Dim builder As New StringBuilder

			builder.Append(String.Format("Update {0} Set ", ValidateTableName(tableName)))
			builder.Append("	tiku_code = ?AreaCode ")
			builder.Append("Where kouji_nbr = ?ConstructionNumber ")
			Return builder.ToString
		End Function
		''' <summary> UpdateAreaCodeメソッドのクエリパラメータを設定する </summary>
		''' <param name="command">クエリパラメータを設定するコマンド</param>
		''' <remarks> パラメータを設定後にコマンドに適用する事 </remarks>
		Private Sub SetUpdateAreaCodeSQLParameter(ByRef command As DatabaseCommand, tableName As String, constructionNumber As String, areaCode As String)
			command.Parameters.Clear()
			command.Parameters.Add(New DatabaseParameter("@ConstructionNumber", DbDataType.NvarChar) With {.Value = constructionNumber})
			command.Parameters.Add(New DatabaseParameter("@AreaCode", DbDataType.NvarChar) With {.Value = areaCode})
		End Sub

#End Region
	End Class
End Namespace
