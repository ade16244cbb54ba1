Option Strict On
Option Explicit On
Option Infer Off

Imports System.Configuration
Imports System.Text
Imports Tortalix.Standard
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard.BaseClass.DataOperation
Imports Robin.PDFImporter.Entities

Namespace DataOperators
    ''' <summary>
    ''' Reads master data and writes the wk_kj_* work tables for one import. Every method reuses the
    ''' base class's SelectCommand, InsertCommand or DeleteCommand, overwriting its text and
    ''' parameters. One call's command must therefore finish before the next call begins.
    ''' </summary>
    Public Class PdfImportDataOperator
        Inherits DataOperator

#Region "初期処理"

        ''' <summary>コンストラクタ</summary>
        Friend Sub New(ByVal connectionName As String)
            ' Both constructors set IsRecordToLog to False, so every operator built here starts
            ' with it off.
            MyBase.New(connectionName)
            ' IsRecordToLog stays False for the whole life of this instance. No method in this
            ' class sets it again, so only a caller that changes the property afterwards can turn
            ' it back on.
            Me.IsRecordToLog = False
        End Sub


        ''' <summary>コンストラクタ（META用）</summary>
        Friend Sub New(ByVal config As ConnectionStringSettings)
            ' This constructor is the same as the one above, except that the base class receives a
            ' ConnectionStringSettings object instead of a connection name. The connection details
            ' therefore come from that object.
            MyBase.New(config)
            Me.IsRecordToLog = False
        End Sub

#End Region

#Region "決定伺い契約課処理部マスタ"

        ''' <summary>
        ''' Fills a table the caller passes in with the agency rows valid on ent.TargetDate, and
        ''' returns what Fill returns. The text and parameters come from the two private helpers in
        ''' this region. The Get and Count methods use the same helpers, so all three see the same
        ''' rows for the same ent.
        ''' </summary>
        Friend Function FillDesisionContractingAgencyMaster(ByVal data As DataTable, ByVal ent As PdfImportEntity) As Integer
            ' The text is set and then the parameter list is cleared and rebuilt, so nothing from
            ' the previous use of SelectCommand carries over.
            Me.SelectCommand.CommandType = CommandType.Text
            ' The text has to be on SelectCommand before the parameters are rebuilt. Fill reads
            ' whatever text and parameters are on the shared command at the moment it runs.
            Me.SelectCommand.CommandText = Me.GetDesisionContractingAgencyMasterCommandText(ent)
            SetDesisionContractingAgencyMasterSQLParameter(Me.SelectCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0

            ' The Clear and the Fill both run inside this Try. A failure in either is logged
            ' together with SelectCommand before it reaches the caller.
            Try
                ' data is passed ByVal, so the new table made for a Nothing argument replaces only
                ' the local copy. The caller's variable stays Nothing, and the caller gets back
                ' only the number that Fill returns.
                If data Is Nothing Then
                    data = New DataTable
                Else
                    ' Existing rows are removed only when DataTableClear is True. Otherwise the
                    ' table is filled as it was passed in.
                    If Me.DataTableClear = True Then
                        data.Clear()
                    End If
                End If

                ' returnValue is the value Fill returns.
                ' GetDesisionContractingAgencyMasterDataCount uses it as the row count.
                returnValue = Me.Fill(data)

            Catch ex As Exception
                ' The failing SelectCommand is passed to the logger along with the exception. That
                ' is why its text and parameters were set before the Try rather than inside it.
                Logger.WriteError(ex, Me.SelectCommand)
                ' Rethrowing skips the Return below. A caller never gets a count from a failed
                ' fill and has to catch the exception itself.
                Throw ex
            End Try

            ' A value of 0 here comes from Fill itself. A failure does not reach this line,
            ' because the Catch above always rethrows.
            Return returnValue
        End Function

        ''' <summary>
        ''' Returns a new table holding the agency rows valid on TargetDate. A failure is logged and
        ''' rethrown.
        ''' </summary>
        Friend Function GetDesisionContractingAgencyMasterData(ByVal ent As PdfImportEntity) As DataTable
            ' This builds the same text and parameter set as FillDesisionContractingAgencyMaster.
            ' For the same ent, the returned table holds the same rows that method would put into
            ' a caller's table.
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetDesisionContractingAgencyMasterCommandText(ent)
            SetDesisionContractingAgencyMasterSQLParameter(Me.SelectCommand, ent)

            'SQL実行
            Dim returnValue As New DataTable

            ' A fresh table is created on every call, so DataTableClear has no effect here. The
            ' returned table belongs to the caller, who is responsible for disposing of it.
            Try
                ' The value Fill returns is dropped here. The result is the table itself, and the
                ' caller reads the number of rows from its Rows collection.
                Me.Fill(returnValue)
            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Counts the agency rows by delegating to FillDesisionContractingAgencyMaster. That method
        ''' resets SelectCommand's text and parameters, so any command left on it by an earlier call
        ''' is replaced.
        ''' </summary>
        Friend Function GetDesisionContractingAgencyMasterDataCount(ByVal ent As PdfImportEntity) As Integer
            Dim returnValue As Integer = 0

            Try
                Dim tmp As New DataTable
                ' The full query runs into a throwaway table only to get the count, so all
                ' matching rows are fetched.
                returnValue = Me.FillDesisionContractingAgencyMaster(tmp, ent)
                tmp.Dispose()
            Catch ex As Exception
                ' No logging happens here. FillDesisionContractingAgencyMaster has already written
                ' the error before rethrowing, so one failure produces one log entry.
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Returns every agency row valid on TargetDate.
        ''' </summary>
        Private Function GetDesisionContractingAgencyMasterCommandText(ByVal ent As PdfImportEntity) As String
            ' Select * returns every column of ma_decision_contracting_agency. The columns of the
            ' filled table follow the table definition rather than a list in this code.
            Dim sql As New StringBuilder

            sql.Append("Select * ")
            sql.Append("From ma_decision_contracting_agency ")
            ' Both ends are inclusive: a row whose start or end date equals the target date is
            ' returned.
            sql.Append("Where apply_date_start <= ?TargetDate ")
            sql.Append("  And apply_date_end >= ?TargetDate ")
            ' A fixed order, so callers see the rows sorted by agency code and then by id.
            sql.Append("Order by contracting_agency_code, id ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' Only the Parameters collection of the command passed in is changed. Every caller passes
        ''' SelectCommand, so this parameter set stays on the shared command until the next select
        ''' rebuilds it.
        ''' </summary>
        Private Sub SetDesisionContractingAgencyMasterSQLParameter(ByRef command As DatabaseCommand, ByVal ent As PdfImportEntity)
            ' Clearing first is what lets every select method share one SelectCommand. Without it,
            ' parameters from the previous lookup would stay attached and be sent with this query.
            command.Parameters.Clear()
            ' ?TargetDate appears twice in the text and is given by this one parameter.
            command.Parameters.Add(New DatabaseParameter("@TargetDate", DbDataType.Int) With {.Value = ent.TargetDate})
        End Sub

#End Region

#Region "ワークテーブル初期処理"

        ''' <summary>
        ''' Empties every table in the list below. None of the Delete statements has a Where clause,
        ''' so all rows in each table are removed, whatever contract_id or kouji_nbr they carry.
        ''' </summary>
        Friend Function DeleteWorkTables() As Integer
            ' This stays 0 when every listed table is already empty. A result of 0 therefore does
            ' not mean that no Delete ran.
            Dim returnValue As Integer = 0

            ' These are the work tables emptied before an import. A new work table has to be added
            ' here to be cleared.
            Dim delTableList() As String = { _
                                "wk_kj_kouji_h", _
                                "wk_kj_uchiwake_d", _
                                "wk_kj_uchiwake_k", _
                                "wk_kj_sekouchiwake", _
                                "wk_kj_sekouchiwake_d", _
                                "wk_kj_tanka_tokutei", _
                                "wk_kj_tanka_ichiran" _
                            }

            ' One Delete runs per table, and returnValue is the total number of rows removed
            ' across all of them. A failure is logged and rethrown, which stops the loop. Tables
            ' cleared in earlier passes are not restored here.
            For ii As Integer = 0 To delTableList.Count - 1

                ' The type, text and parameters are reset on each pass, because the one shared
                ' DeleteCommand carries all seven statements in turn.
                Me.DeleteCommand.CommandType = CommandType.Text
                ' The whole array and the index are passed, and the helper picks the name. For
                ' example, ii = 2 selects wk_kj_uchiwake_k, and ii = 6 selects
                ' wk_kj_tanka_ichiran.
                Me.DeleteCommand.CommandText = Me.GetDeleteWorkTablesCommandText(delTableList, ii)
                SetDeleteWorkTablesSQLParameter(Me.DeleteCommand)

                'SQL実行
                Try
                    ' Each pass adds what DeleteData returns. For example, if DeleteData reports
                    ' 1, 40, 12, 0, 0, 5 and 300 rows for the seven tables, the method returns
                    ' 358.
                    returnValue += Me.DeleteData
                Catch ex As Exception
                    Logger.WriteError(ex, Me.DeleteCommand)
                    Throw ex
                End Try

            Next

            Return returnValue
        End Function


        ''' <summary>
        ''' tableIndex is used without a range check. An index outside the array raises
        ''' IndexOutOfRangeException before any text is built.
        ''' </summary>
        Private Function GetDeleteWorkTablesCommandText(ByVal targetTableName() As String, ByVal tableIndex As Integer) As String
            Dim sql As New StringBuilder

            ' The table name is put into the text with String.Format because an identifier cannot
            ' be passed as a parameter. Names come only from delTableList.
            sql.Append(String.Format("Delete From {0}", targetTableName(tableIndex)))

            Dim CommandText As String
            CommandText = sql.ToString
            Return CommandText
        End Function

        Private Sub SetDeleteWorkTablesSQLParameter(ByRef command As DatabaseCommand)
            ' Delete uses no placeholders. Clearing removes parameters left on DeleteCommand by
            ' its previous use.
            command.Parameters.Clear()

        End Sub

#End Region

#Region "ワーク工事見出し"

        ''' <summary>
        ''' Inserts one header row into wk_kj_kouji_h. A failure is logged and rethrown to the
        ''' caller.
        ''' </summary>
        Friend Function InsertWorkConstructionHeader(ByVal ent As KoujiHEntity) As Integer
            ' This rewrites the text and parameters on the shared InsertCommand. Each call sends
            ' exactly one row, and nothing from the previous insert is carried over.
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertWorkConstructionHeaderCommandText(ent)
            SetInsertWorkConstructionHeaderSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                ' The value InsertData returns is passed back to the caller unchanged. The caller
                ' decides what that number means for the row just written.
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' The statement text is fixed. The values from ent reach the database only through the
        ''' parameters added by SetInsertWorkConstructionHeaderSQLParameter.
        ''' </summary>
        Private Function GetInsertWorkConstructionHeaderCommandText(ByVal ent As KoujiHEntity) As String
            Dim sql As New StringBuilder

            ' The column list and the Values list are matched by position: the nth column receives
            ' the nth placeholder. A new column needs an entry in both lists at the same position
            ' and a parameter in SetInsertWorkConstructionHeaderSQLParameter.
            sql.Append("Insert Into wk_kj_kouji_h (")
            sql.Append("	contract_id, work_kbn, type_nbr, kouji_nbr, kouji_name, ")
            sql.Append("	kouji_basyo, hatyu, kurai, kousyu, keihi_ritsu, tiku_hosei, ")
            sql.Append("	image_up, jiki_hosei, takasa, kaijyo_hosei, maebarai, hosyou, ")
            sql.Append("	kouji_kbn, tiku_code, tiku_name, tan_tek_ymd, tan_tek_ymd2, ")
            sql.Append("	sakusei, shohi_zei, kyo_hosei, image_hosei, gen_hosei, ")
            sql.Append("	ipn_hosei, kouji_kakaku, kyo_hosei2, image_hosei2, gen_hosei2, ")
            sql.Append("	ipn_hosei2, kouji_kakaku2, ")
            sql.Append("	yotei_kingaku1, rakusatu_kingaku1, bikou, shukyu_flag, ")
            sql.Append("	shukyu_flag2, productivity_years, costs_years, machine_years, ")
            ' The last four columns, ict_flag through hotsummer_rate2, form two pairs. Each pair
            ' is fed from a First and a Change property at the end of the setter.
            sql.Append("	prefectures_code, insert_id, update_id, ict_flag, ict_flag2, hotsummer_rate, hotsummer_rate2 ")
            sql.Append(") Values (")
            sql.Append("	?ContractId, ?WorkKubun, ?TypeNumbr, ?KoujiNumbr, ?KoujiName, ")
            sql.Append("	?KoujiBasyo, ?Hatyu, ?Kurai, ?Kousyu, ?KeihiRitsu, ?TikuHosei, ")
            sql.Append("	?ImageUp, ?JikiHosei, ?Takasa, ?KaijyoHosei, ?Maebarai, ?Hosyou, ")
            sql.Append("	?KoujiKubun, ?TikuCode, ?TikuName, ?TankaTekiyoubi, ?TankaTekiyoubi2, ")
            sql.Append("	?Sakusei, ?Shohi_zei, ?KyoHosei, ?ImageHosei, ?GenHosei, ")
            sql.Append("	?IpnHosei, ?KoujiKakaku, ?KyoHosei2, ?ImageHosei2, ?GenHosei2, ")
            sql.Append("	?IpnHosei2, ?KoujiKakaku2,  ")
            sql.Append("	?YoteiKingaku1, ?RakusatuKingaku1, ?Bikou, ?ShukyuFlag, ")
            sql.Append("	?ShukyuFlag2, ?ProductivityYears, ?CostsYears, ?MachineYears, ")
            ' ?HotSummer and ?HotSummer2 fill hotsummer_rate and hotsummer_rate2. The placeholder
            ' names differ from the column names, so they match only by position in the two lists.
            sql.Append("	?PrefecturesCode, ?InsertId, ?UpdateId, ?IctFlag, ?IctFlag2, ?HotSummer, ?HotSummer2 ")
            sql.Append(")")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' Adds one DatabaseParameter for each placeholder in the header text. Each parameter has
        ''' the placeholder's name with @ in place of ?, and all values except the two ids come from
        ''' ent.
        ''' </summary>
        Private Sub SetInsertWorkConstructionHeaderSQLParameter(ByRef command As DatabaseCommand, ByVal ent As KoujiHEntity)
            command.Parameters.Clear()

            ' ContractId, WorkKubun, TypeNumber and KoujiNumber come first in every insert in this
            ' class. As a result, every work table starts with the same four identifying columns.
            command.Parameters.Add(New DatabaseParameter("@ContractId", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@WorkKubun", DbDataType.Int) With {.Value = ent.WorkKubun})
            ' The parameter is named @TypeNumbr, after the ?TypeNumbr placeholder, while the
            ' entity property is TypeNumber. When editing, keep the parameter spelling the same as
            ' the placeholder, not as the property.
            command.Parameters.Add(New DatabaseParameter("@TypeNumbr", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@KoujiNumbr", DbDataType.Int) With {.Value = ent.KoujiNumber})
            command.Parameters.Add(New DatabaseParameter("@KoujiName", DbDataType.VarChar) With {.Value = ent.KoujiName})
            command.Parameters.Add(New DatabaseParameter("@KoujiBasyo", DbDataType.VarChar) With {.Value = ent.KoujiBasyo})
            command.Parameters.Add(New DatabaseParameter("@Hatyu", DbDataType.VarChar) With {.Value = ent.Hatyu})
            command.Parameters.Add(New DatabaseParameter("@Kurai", DbDataType.VarChar) With {.Value = ent.Kurai})
            command.Parameters.Add(New DatabaseParameter("@Kousyu", DbDataType.VarChar) With {.Value = ent.Kousyu})
            command.Parameters.Add(New DatabaseParameter("@KeihiRitsu", DbDataType.Real) With {.Value = ent.KeihiRitsu})
            command.Parameters.Add(New DatabaseParameter("@TikuHosei", DbDataType.VarChar) With {.Value = ent.TikuHosei})
            command.Parameters.Add(New DatabaseParameter("@ImageUp", DbDataType.VarChar) With {.Value = ent.ImageUp})
            command.Parameters.Add(New DatabaseParameter("@JikiHosei", DbDataType.Real) With {.Value = ent.JikiHosei})
            command.Parameters.Add(New DatabaseParameter("@Takasa", DbDataType.Real) With {.Value = ent.Takasa})
            command.Parameters.Add(New DatabaseParameter("@KaijyoHosei", DbDataType.VarChar) With {.Value = ent.KaijyoHosei})
            command.Parameters.Add(New DatabaseParameter("@Maebarai", DbDataType.Real) With {.Value = ent.Maebarai})
            command.Parameters.Add(New DatabaseParameter("@Hosyou", DbDataType.VarChar) With {.Value = ent.Hosyou})
            command.Parameters.Add(New DatabaseParameter("@KoujiKubun", DbDataType.VarChar) With {.Value = ent.KoujiKubun})
            command.Parameters.Add(New DatabaseParameter("@TikuCode", DbDataType.VarChar) With {.Value = ent.TikuCode})
            command.Parameters.Add(New DatabaseParameter("@TikuName", DbDataType.VarChar) With {.Value = ent.TikuName})
            ' The TanTekYmd and TanTekYmd2 properties are sent as VarChar under the TankaTekiyoubi
            ' names. Their placeholders fill tan_tek_ymd and tan_tek_ymd2.
            command.Parameters.Add(New DatabaseParameter("@TankaTekiyoubi", DbDataType.VarChar) With {.Value = ent.TanTekYmd})
            command.Parameters.Add(New DatabaseParameter("@TankaTekiyoubi2", DbDataType.VarChar) With {.Value = ent.TanTekYmd2})
            ' Sakusei is the only NVarChar parameter in this insert. Every other text value here
            ' is sent as VarChar.
            command.Parameters.Add(New DatabaseParameter("@Sakusei", DbDataType.NVarChar) With {.Value = ent.Sakusei})
            command.Parameters.Add(New DatabaseParameter("@Shohi_zei", DbDataType.Real) With {.Value = ent.ShohiZei})
            command.Parameters.Add(New DatabaseParameter("@KyoHosei", DbDataType.VarChar) With {.Value = ent.KyoHosei})
            command.Parameters.Add(New DatabaseParameter("@ImageHosei", DbDataType.VarChar) With {.Value = ent.ImageHosei})
            command.Parameters.Add(New DatabaseParameter("@GenHosei", DbDataType.VarChar) With {.Value = ent.GenHosei})
            command.Parameters.Add(New DatabaseParameter("@IpnHosei", DbDataType.VarChar) With {.Value = ent.IpnHosei})
            command.Parameters.Add(New DatabaseParameter("@KoujiKakaku", DbDataType.VarChar) With {.Value = ent.KoujiKakaku})
            command.Parameters.Add(New DatabaseParameter("@KyoHosei2", DbDataType.VarChar) With {.Value = ent.KyoHosei2})
            command.Parameters.Add(New DatabaseParameter("@ImageHosei2", DbDataType.VarChar) With {.Value = ent.ImageHosei2})
            command.Parameters.Add(New DatabaseParameter("@GenHosei2", DbDataType.VarChar) With {.Value = ent.GenHosei2})
            command.Parameters.Add(New DatabaseParameter("@IpnHosei2", DbDataType.VarChar) With {.Value = ent.IpnHosei2})
            command.Parameters.Add(New DatabaseParameter("@KoujiKakaku2", DbDataType.VarChar) With {.Value = ent.KoujiKakaku2})
            command.Parameters.Add(New DatabaseParameter("@YoteiKingaku1", DbDataType.Money) With {.Value = ent.YoteiKingaku1})
            command.Parameters.Add(New DatabaseParameter("@RakusatuKingaku1", DbDataType.Money) With {.Value = ent.RakusatuKingaku1})
            command.Parameters.Add(New DatabaseParameter("@Bikou", DbDataType.VarChar) With {.Value = ent.Bikou})
            command.Parameters.Add(New DatabaseParameter("@ShukyuFlag", DbDataType.VarChar) With {.Value = ent.ShukyuFlag})
            command.Parameters.Add(New DatabaseParameter("@ShukyuFlag2", DbDataType.VarChar) With {.Value = ent.ShukyuFlag2})
            command.Parameters.Add(New DatabaseParameter("@ProductivityYears", DbDataType.Real) With {.Value = ent.ProductivityYears})
            command.Parameters.Add(New DatabaseParameter("@CostsYears", DbDataType.Real) With {.Value = ent.CostsYears})
            command.Parameters.Add(New DatabaseParameter("@MachineYears", DbDataType.Real) With {.Value = ent.MachineYears})
            command.Parameters.Add(New DatabaseParameter("@PrefecturesCode", DbDataType.VarChar) With {.Value = ent.PrefecturesCode})
            ' insert_id and update_id are both taken from UserInfo.AccountId, not from ent, so a
            ' new row starts with the same creator and updater.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            ' The First values go to the columns without a suffix, and the Change values go to the
            ' columns ending in 2.
            command.Parameters.Add(New DatabaseParameter("@IctFlag", DbDataType.VarChar) With {.Value = ent.IctFlagFirst})
            command.Parameters.Add(New DatabaseParameter("@IctFlag2", DbDataType.VarChar) With {.Value = ent.IctFlagChange})
            command.Parameters.Add(New DatabaseParameter("@HotSummer", DbDataType.VarChar) With {.Value = ent.HotsummerRateFirst})
            command.Parameters.Add(New DatabaseParameter("@HotSummer2", DbDataType.VarChar) With {.Value = ent.HotsummerRateChange})
        End Sub

#End Region


#Region "ワーク工事内訳明細（直接工事費科目）"

        ''' <summary>
        ''' Inserts one direct-cost line into wk_kj_uchiwake_d. A failure is logged and rethrown.
        ''' </summary>
        Friend Function InsertWorkConstractionDetailDirect(ByVal ent As KoujiUchiwakeDEntity) As Integer
            ' Same flow as the header insert. The text and parameters replace whatever the
            ' previous call left on InsertCommand, and one direct-cost row is written per call.
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertWorkConstractionDetailDirectCommandText(ent)
            SetInsertWorkConstractionDetailDirectSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' The parameters in the setter follow this column order, from ContractId down to
        ''' ShinkiKosyuFlg. A new column needs a placeholder here and a parameter there, both at the
        ''' same position.
        ''' </summary>
        Private Function GetInsertWorkConstractionDetailDirectCommandText(ByVal ent As KoujiUchiwakeDEntity) As String
            Dim sql As New StringBuilder

            ' Same column list as wk_kj_uchiwake_k in
            ' GetInsertWorkConstractionDetailCommonCommandText. A change to one list is normally
            ' needed in the other.
            sql.Append("Insert Into wk_kj_uchiwake_d (")
            sql.Append("	contract_id, work_kbn, type_nbr, kouji_nbr, nbr, ")
            sql.Append("	block_nbr1, block_nbr2, block_nbr3, block_nbr4, block_nbr5, ")
            sql.Append("	meisai_nbr, kousyu_nbr, syubetsu_nbr, ")
            sql.Append("	meisyo, kikaku, tekiyo1, tekiyo2, suryo1, suryo2, ")
            sql.Append("	tani_code, tani_name, keijyo_ritsu, roumu, keihi_kbn, ")
            sql.Append("	kadou_kbn1, kadou_kbn2, kadou_kbn3, kadou_kbn4, ")
            sql.Append("	tiku_code, tan_tek_ymd, bikou1, bikou2, bikou3, bikou4, ")
            ' shinki_kosyu_flg is last in the column list. It is filled from ent.NewStructureFlag,
            ' which is added last in the setter.
            sql.Append("	insert_id, update_id, shinki_kosyu_flg ")
            sql.Append(") Values (")
            sql.Append("	?ContractId, ?WorkKubun, ?TypeNumber,  ?KoujiNumber, ?Number, ")
            sql.Append("	?BlockNumber1, ?BlockNumber2, ?BlockNumber3, ?BlockNumber4, ?BlockNumber5, ")
            sql.Append("	?MeisaiNumber, ?KousyuNumber, ?SyubetsuNumber, ")
            sql.Append("	?Meisyo, ?Kikaku, ?Tekiyo1, ?Tekiyo2, ?Suryo1, ?Suryo2, ")
            sql.Append("	?TaniCode, ?TaniName, ?KeijyoRitsu, ?Roumu, ?KeihiKubun, ")
            sql.Append("	?KadouKubun1, ?KadouKubun2, ?KadouKubun3, ?KadouKubun4, ")
            sql.Append("	?TikuCode, ?TankaTekiyoubi, ?Bikou1, ?Bikou2, ?Bikou3, ?Bikou4, ")
            sql.Append("	?InsertId, ?UpdateId, ?ShinkiKosyuFlg ")
            sql.Append(") ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' This matches SetInsertWorkConstractionDetailCommonSQLParameter line for line, including
        ''' each DbDataType. The only difference is the entity class it reads from, so a type change
        ''' here normally belongs there too.
        ''' </summary>
        Private Sub SetInsertWorkConstractionDetailDirectSQLParameter(ByRef command As DatabaseCommand, ByVal ent As KoujiUchiwakeDEntity)
            command.Parameters.Clear()

            command.Parameters.Add(New DatabaseParameter("@ContractId", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@WorkKubun", DbDataType.Int) With {.Value = ent.WorkKubun})
            command.Parameters.Add(New DatabaseParameter("@TypeNumber", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@KoujiNumber", DbDataType.Int) With {.Value = ent.KoujiNumber})
            ' Number and the five block numbers are sent as Real, while the four identifiers above
            ' are sent as Int.
            command.Parameters.Add(New DatabaseParameter("@Number", DbDataType.Real) With {.Value = ent.Number})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber1", DbDataType.Real) With {.Value = ent.BlockNumber1})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber2", DbDataType.Real) With {.Value = ent.BlockNumber2})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber3", DbDataType.Real) With {.Value = ent.BlockNumber3})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber4", DbDataType.Real) With {.Value = ent.BlockNumber4})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber5", DbDataType.Real) With {.Value = ent.BlockNumber5})
            command.Parameters.Add(New DatabaseParameter("@MeisaiNumber", DbDataType.Real) With {.Value = ent.MeisaiNumber})
            command.Parameters.Add(New DatabaseParameter("@KousyuNumber", DbDataType.Real) With {.Value = ent.KousyuNumber})
            command.Parameters.Add(New DatabaseParameter("@SyubetsuNumber", DbDataType.VarChar) With {.Value = ent.SyubetsuNumber})
            command.Parameters.Add(New DatabaseParameter("@Meisyo", DbDataType.VarChar) With {.Value = ent.Meisyo})
            command.Parameters.Add(New DatabaseParameter("@Kikaku", DbDataType.VarChar) With {.Value = ent.Kikaku})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo1", DbDataType.VarChar) With {.Value = ent.Tekiyo1})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo2", DbDataType.VarChar) With {.Value = ent.Tekiyo2})
            ' Suryo1, Suryo2, KeijyoRitsu, Roumu and KadouKubun1 are sent as Money. KadouKubun2 to
            ' KadouKubun4 are sent as Real.
            command.Parameters.Add(New DatabaseParameter("@Suryo1", DbDataType.Money) With {.Value = ent.Suryo1})
            command.Parameters.Add(New DatabaseParameter("@Suryo2", DbDataType.Money) With {.Value = ent.Suryo2})
            command.Parameters.Add(New DatabaseParameter("@TaniCode", DbDataType.VarChar) With {.Value = ent.TaniCode})
            command.Parameters.Add(New DatabaseParameter("@TaniName", DbDataType.VarChar) With {.Value = ent.TaniName})
            command.Parameters.Add(New DatabaseParameter("@KeijyoRitsu", DbDataType.Money) With {.Value = ent.KeijyoRitsu})
            command.Parameters.Add(New DatabaseParameter("@Roumu", DbDataType.Money) With {.Value = ent.Roumu})
            command.Parameters.Add(New DatabaseParameter("@KeihiKubun", DbDataType.VarChar) With {.Value = ent.KeihiKubun})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun1", DbDataType.Money) With {.Value = ent.KadouKubun1})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun2", DbDataType.Real) With {.Value = ent.KadouKubun2})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun3", DbDataType.Real) With {.Value = ent.KadouKubun3})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun4", DbDataType.Real) With {.Value = ent.KadouKubun4})
            command.Parameters.Add(New DatabaseParameter("@TikuCode", DbDataType.VarChar) With {.Value = ent.TikuCode})
            command.Parameters.Add(New DatabaseParameter("@TankaTekiyoubi", DbDataType.VarChar) With {.Value = ent.TankaTekiyoubi})
            command.Parameters.Add(New DatabaseParameter("@Bikou1", DbDataType.VarChar) With {.Value = ent.Bikou1})
            command.Parameters.Add(New DatabaseParameter("@Bikou2", DbDataType.VarChar) With {.Value = ent.Bikou2})
            command.Parameters.Add(New DatabaseParameter("@Bikou3", DbDataType.VarChar) With {.Value = ent.Bikou3})
            command.Parameters.Add(New DatabaseParameter("@Bikou4", DbDataType.VarChar) With {.Value = ent.Bikou4})
            ' The ids come from UserInfo.AccountId, not from ent.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            command.Parameters.Add(New DatabaseParameter("@ShinkiKosyuFlg", DbDataType.VarChar) With {.Value = ent.NewStructureFlag})
        End Sub

#End Region

#Region "ワーク工事内訳明細（共通費工事原価科目）"

        ''' <summary>
        ''' Inserts one common-cost line into wk_kj_uchiwake_k. A failure is logged and rethrown.
        ''' </summary>
        Friend Function InsertWorkConstractionDetailCommon(ByVal ent As KoujiUchiwakeKEntity) As Integer
            ' Writes one common-cost row per call. It uses the same shared InsertCommand as the
            ' direct-cost insert, so the two calls must not overlap.
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertWorkConstractionDetailCommonCommandText(ent)
            SetInsertWorkConstractionDetailCommonSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        Private Function GetInsertWorkConstractionDetailCommonCommandText(ByVal ent As KoujiUchiwakeKEntity) As String
            Dim sql As New StringBuilder

            ' Same column list and placeholders as the direct-cost insert, with only the target
            ' table differing.
            sql.Append("Insert Into wk_kj_uchiwake_k (")
            sql.Append("	contract_id, work_kbn, type_nbr, kouji_nbr, nbr, ")
            sql.Append("	block_nbr1, block_nbr2, block_nbr3, block_nbr4, block_nbr5, ")
            sql.Append("	meisai_nbr, kousyu_nbr, syubetsu_nbr, ")
            sql.Append("	meisyo, kikaku, tekiyo1, tekiyo2, suryo1, suryo2, ")
            sql.Append("	tani_code, tani_name, keijyo_ritsu, roumu, keihi_kbn, ")
            sql.Append("	kadou_kbn1, kadou_kbn2, kadou_kbn3, kadou_kbn4, ")
            sql.Append("	tiku_code, tan_tek_ymd, bikou1, bikou2, bikou3, bikou4, ")
            sql.Append("	insert_id, update_id, shinki_kosyu_flg ")
            sql.Append(") Values (")
            sql.Append("	?ContractId, ?WorkKubun, ?TypeNumber, ?KoujiNumber, ?Number, ")
            sql.Append("	?BlockNumber1, ?BlockNumber2, ?BlockNumber3, ?BlockNumber4, ?BlockNumber5, ")
            sql.Append("	?MeisaiNumber, ?KousyuNumber, ?SyubetsuNumber, ")
            sql.Append("	?Meisyo, ?Kikaku, ?Tekiyo1, ?Tekiyo2, ?Suryo1, ?Suryo2, ")
            sql.Append("	?TaniCode, ?TaniName, ?KeijyoRitsu, ?Roumu, ?KeihiKubun, ")
            sql.Append("	?KadouKubun1, ?KadouKubun2, ?KadouKubun3, ?KadouKubun4, ")
            sql.Append("	?TikuCode, ?TankaTekiyoubi, ?Bikou1, ?Bikou2, ?Bikou3, ?Bikou4, ")
            sql.Append("	?InsertId, ?UpdateId, ?ShinkiKosyuFlg ")
            sql.Append(") ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' Adds the parameters in the same order and with the same types as the direct-cost setter.
        ''' All values except the two ids come from the KoujiUchiwakeKEntity passed in.
        ''' </summary>
        Private Sub SetInsertWorkConstractionDetailCommonSQLParameter(ByRef command As DatabaseCommand, ByVal ent As KoujiUchiwakeKEntity)
            command.Parameters.Clear()

            command.Parameters.Add(New DatabaseParameter("@ContractId", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@WorkKubun", DbDataType.Int) With {.Value = ent.WorkKubun})
            command.Parameters.Add(New DatabaseParameter("@TypeNumber", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@KoujiNumber", DbDataType.Int) With {.Value = ent.KoujiNumber})
            command.Parameters.Add(New DatabaseParameter("@Number", DbDataType.Real) With {.Value = ent.Number})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber1", DbDataType.Real) With {.Value = ent.BlockNumber1})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber2", DbDataType.Real) With {.Value = ent.BlockNumber2})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber3", DbDataType.Real) With {.Value = ent.BlockNumber3})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber4", DbDataType.Real) With {.Value = ent.BlockNumber4})
            command.Parameters.Add(New DatabaseParameter("@BlockNumber5", DbDataType.Real) With {.Value = ent.BlockNumber5})
            command.Parameters.Add(New DatabaseParameter("@MeisaiNumber", DbDataType.Real) With {.Value = ent.MeisaiNumber})
            command.Parameters.Add(New DatabaseParameter("@KousyuNumber", DbDataType.Real) With {.Value = ent.KousyuNumber})
            command.Parameters.Add(New DatabaseParameter("@SyubetsuNumber", DbDataType.VarChar) With {.Value = ent.SyubetsuNumber})
            command.Parameters.Add(New DatabaseParameter("@Meisyo", DbDataType.VarChar) With {.Value = ent.Meisyo})
            command.Parameters.Add(New DatabaseParameter("@Kikaku", DbDataType.VarChar) With {.Value = ent.Kikaku})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo1", DbDataType.VarChar) With {.Value = ent.Tekiyo1})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo2", DbDataType.VarChar) With {.Value = ent.Tekiyo2})
            command.Parameters.Add(New DatabaseParameter("@Suryo1", DbDataType.Money) With {.Value = ent.Suryo1})
            command.Parameters.Add(New DatabaseParameter("@Suryo2", DbDataType.Money) With {.Value = ent.Suryo2})
            command.Parameters.Add(New DatabaseParameter("@TaniCode", DbDataType.VarChar) With {.Value = ent.TaniCode})
            command.Parameters.Add(New DatabaseParameter("@TaniName", DbDataType.VarChar) With {.Value = ent.TaniName})
            command.Parameters.Add(New DatabaseParameter("@KeijyoRitsu", DbDataType.Money) With {.Value = ent.KeijyoRitsu})
            command.Parameters.Add(New DatabaseParameter("@Roumu", DbDataType.Money) With {.Value = ent.Roumu})
            command.Parameters.Add(New DatabaseParameter("@KeihiKubun", DbDataType.VarChar) With {.Value = ent.KeihiKubun})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun1", DbDataType.Money) With {.Value = ent.KadouKubun1})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun2", DbDataType.Real) With {.Value = ent.KadouKubun2})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun3", DbDataType.Real) With {.Value = ent.KadouKubun3})
            command.Parameters.Add(New DatabaseParameter("@KadouKubun4", DbDataType.Real) With {.Value = ent.KadouKubun4})
            command.Parameters.Add(New DatabaseParameter("@TikuCode", DbDataType.VarChar) With {.Value = ent.TikuCode})
            command.Parameters.Add(New DatabaseParameter("@TankaTekiyoubi", DbDataType.VarChar) With {.Value = ent.TankaTekiyoubi})
            command.Parameters.Add(New DatabaseParameter("@Bikou1", DbDataType.VarChar) With {.Value = ent.Bikou1})
            command.Parameters.Add(New DatabaseParameter("@Bikou2", DbDataType.VarChar) With {.Value = ent.Bikou2})
            command.Parameters.Add(New DatabaseParameter("@Bikou3", DbDataType.VarChar) With {.Value = ent.Bikou3})
            command.Parameters.Add(New DatabaseParameter("@Bikou4", DbDataType.VarChar) With {.Value = ent.Bikou4})
            ' The ids come from UserInfo.AccountId, not from ent.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            command.Parameters.Add(New DatabaseParameter("@ShinkiKosyuFlg", DbDataType.VarChar) With {.Value = ent.NewStructureFlag})
        End Sub

#End Region

#Region "施工内訳"

        ''' <summary>
        ''' Inserts one construction breakdown row into wk_kj_sekouchiwake. A failure is logged
        ''' together with InsertCommand and then rethrown to the caller.
        ''' </summary>
        Friend Function InsertConstructionBreakdown(ByVal ent As KoujiSekoUchiwakeEntity) As Integer
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertConstructionBreakdownCommandText(ent)
            SetInsertConstructionBreakdownSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        Private Function GetInsertConstructionBreakdownCommandText(ByVal ent As KoujiSekoUchiwakeEntity) As String
            Dim sql As New StringBuilder

            ' The column list and the Values list are matched by position. Keep them and
            ' SetInsertConstructionBreakdownSQLParameter in step.
            sql.Append("Insert Into wk_kj_sekouchiwake (")
            sql.Append("   contract_id, work_kbn, type_nbr, kouji_nbr, ")
            ' kouji_meisai_nbr, kouji_meisai_nbr_subID and uchiwake_nbr also appear in
            ' wk_kj_sekouchiwake_d and wk_kj_tanka_tokutei. These values can therefore be matched
            ' across the three tables.
            sql.Append("   kouji_meisai_nbr, kouji_meisai_nbr_subID, uchiwake_nbr, ")
            sql.Append("   common_code, local_code, meisyo, kikaku, tekiyo, suryo, ")
            sql.Append("   tani_code, tani_name, kikai_kouseihi, roumu_kouseihi, ")
            sql.Append("   zairyo_kouseihi, shijyotanka_kouseihi, hyojyun_tanka, biko, marume_code, ")
            sql.Append("	insert_id, update_id  ")
            sql.Append(") Values (")
            ' Unlike the header and line-item inserts, the placeholders in this statement use
            ' underscores. The @ names in the setter follow this spelling, so ?Contract_Id is
            ' given by @Contract_Id.
            sql.Append("   ?Contract_Id, ?Work_Kbn, ?Type_Nbr, ?Kouji_Nbr, ")
            sql.Append("   ?Kouji_Meisai_Nbr, ?Kouji_Meisai_Nbr_SubID, ?Uchiwake_Nbr, ")
            sql.Append("   ?Common_Code, ?Local_Code, ?Meisyo, ?Kikaku, ?Tekiyo, ?Suryo, ")
            sql.Append("   ?Tani_Code, ?Tani_Name, ?Kikai_Kouseihi, ?Roumu_Kouseihi, ")
            sql.Append("   ?Zairyo_Kouseihi, ?Shijyotanka_Kouseihi, ?Hyojyun_Tanka, ?Biko, ?Marume_Code, ")
            sql.Append("	?InsertId, ?UpdateId ")
            sql.Append(") ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText

        End Function

        ''' <summary>
        ''' Every value except the two ids is copied from ent unchanged. The DbDataType on each line
        ''' is the type that value is sent as.
        ''' </summary>
        Private Sub SetInsertConstructionBreakdownSQLParameter(ByRef command As DatabaseCommand, ByVal ent As KoujiSekoUchiwakeEntity)
            command.Parameters.Clear()

            command.Parameters.Add(New DatabaseParameter("@Contract_Id", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@Work_Kbn", DbDataType.Int) With {.Value = ent.WorkKubun})
            command.Parameters.Add(New DatabaseParameter("@Type_Nbr", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Nbr", DbDataType.Int) With {.Value = ent.KoujiNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Meisai_Nbr", DbDataType.Real) With {.Value = ent.KoujiMeisaiNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Meisai_Nbr_SubID", DbDataType.Real) With {.Value = ent.KoujiMeisaiNumberSubID})
            command.Parameters.Add(New DatabaseParameter("@Uchiwake_Nbr", DbDataType.Int) With {.Value = ent.UchiwakeNumber})
            command.Parameters.Add(New DatabaseParameter("@Common_Code", DbDataType.Int) With {.Value = ent.CommonCode})
            command.Parameters.Add(New DatabaseParameter("@Local_Code", DbDataType.Int) With {.Value = ent.LocalCode})
            command.Parameters.Add(New DatabaseParameter("@Meisyo", DbDataType.Int) With {.Value = ent.Meisyo})
            command.Parameters.Add(New DatabaseParameter("@Kikaku", DbDataType.Int) With {.Value = ent.Kikaku})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo", DbDataType.Int) With {.Value = ent.Tekiyo})
            command.Parameters.Add(New DatabaseParameter("@Suryo", DbDataType.Int) With {.Value = ent.Suryo})
            command.Parameters.Add(New DatabaseParameter("@Tani_Code", DbDataType.Int) With {.Value = ent.TaniCode})
            command.Parameters.Add(New DatabaseParameter("@Tani_Name", DbDataType.Int) With {.Value = ent.TaniName})
            command.Parameters.Add(New DatabaseParameter("@Kikai_Kouseihi", DbDataType.Int) With {.Value = ent.KikaiKouseihi})
            command.Parameters.Add(New DatabaseParameter("@Roumu_Kouseihi", DbDataType.Int) With {.Value = ent.RoumuKouseihi})
            command.Parameters.Add(New DatabaseParameter("@Zairyo_Kouseihi", DbDataType.Int) With {.Value = ent.ZairyoKouseihi})
            command.Parameters.Add(New DatabaseParameter("@Shijyotanka_Kouseihi", DbDataType.Int) With {.Value = ent.ShijyoTankaKouseihi})
            ' Hyojyun_Tanka is the only Money parameter in this setter. It reads the property
            ' HyojunTanka, whose spelling differs from the placeholder's.
            command.Parameters.Add(New DatabaseParameter("@Hyojyun_Tanka", DbDataType.Money) With {.Value = ent.HyojunTanka})
            command.Parameters.Add(New DatabaseParameter("@Biko", DbDataType.Int) With {.Value = ent.Bikou})
            command.Parameters.Add(New DatabaseParameter("@Marume_Code", DbDataType.Int) With {.Value = ent.Marume_Code})
            ' The ids come from UserInfo.AccountId here. The breakdown detail, condition and price
            ' list inserts take them from ent instead.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.VarChar) With {.Value = UserInfo.AccountId})

        End Sub

#End Region

#Region "施工内訳明細"

        ''' <summary>
        ''' Inserts one breakdown detail line into wk_kj_sekouchiwake_d. A failure is logged and
        ''' rethrown.
        ''' </summary>
        Friend Function InsertConstructionBreakdownDetail(ByVal ent As KoujiSekouUchiwakeDEntity) As Integer
            ' Same flow as the other inserts: one call writes one detail row through the shared
            ' InsertCommand, and the result of InsertData is returned.
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertConstructionBreakdownDetailCommandText(ent)
            SetInsertConstructionBreakdownDetailSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        Private Function GetInsertConstructionBreakdownDetailCommandText(ByVal ent As KoujiSekouUchiwakeDEntity) As String
            Dim sql As New StringBuilder

            ' The column list and the Values list are matched by position. Keep them and
            ' SetInsertConstructionBreakdownDetailSQLParameter in step.
            sql.Append("Insert Into wk_kj_sekouchiwake_d (")
            sql.Append("   contract_id, work_kbn, type_nbr, kouji_nbr, ")
            sql.Append("   kouji_meisai_nbr, kouji_meisai_nbr_subID, ")
            sql.Append("   meisai_gyo_nbr, uchiwake_nbr, common_code, ")
            sql.Append("   meisyo, kikaku, tekiyo, suryo, tani_code, tani_name, ")
            ' kouseihi and the four tokyo columns sit between the amounts and the notes. The
            ' setter adds their parameters in the same order.
            sql.Append("   tanka, kingaku, kouseihi, meisyo_tokyo, ")
            sql.Append("   kikaku_tokyo, tekiyo_tokyo, tanka_tokyo, ")
            sql.Append("   bikou1, bikou2, bikou3, zappi_hosei, ")
            sql.Append("   insert_id, update_id ")
            sql.Append(") Values (")
            sql.Append("   ?Contract_Id, ?Work_Kbn, ?Type_Nbr, ?Kouji_Nbr, ")
            sql.Append("   ?Kouji_Meisai_Nbr, ?Kouji_Meisai_Nbr_SubID, ")
            sql.Append("   ?Meisai_Gyo_Nbr, ?Uchiwake_Nbr, ?Common_Code, ")
            sql.Append("   ?Meisyo, ?Kikaku, ?Tekiyo, ?Suryo, ?Tani_Code, ?Tani_Name, ")
            sql.Append("   ?Tanka, ?Kingaku, ?Kouseihi, ?Meisyo_Tokyo, ")
            sql.Append("   ?Kikaku_Tokyo, ?Tekiyo_Tokyo, ?Tanka_Tokyo, ")
            sql.Append("   ?Bikou1, ?Bikou2, ?Bikou3, ?ZappiHosei, ")
            sql.Append("	?InsertId, ?UpdateId ")
            sql.Append(") ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' Every parameter is copied from the KoujiSekouUchiwakeDEntity passed in, and nothing is
        ''' computed here. For example, kingaku is stored exactly as ent.Kingaku holds it and is not
        ''' derived from Suryo and Tanka.
        ''' </summary>
        Private Sub SetInsertConstructionBreakdownDetailSQLParameter(ByRef command As DatabaseCommand, _
                                                                     ByVal ent As KoujiSekouUchiwakeDEntity)
            command.Parameters.Clear()

            command.Parameters.Add(New DatabaseParameter("@Contract_Id", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@Work_Kbn", DbDataType.Int) With {.Value = ent.WorkKubun})
            command.Parameters.Add(New DatabaseParameter("@Type_Nbr", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Nbr", DbDataType.Int) With {.Value = ent.KoujiNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Meisai_Nbr", DbDataType.Real) With {.Value = ent.KoujiMeisaiNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Meisai_Nbr_SubID", DbDataType.Real) With {.Value = ent.KoujiMeisaiNumberSubID})
            command.Parameters.Add(New DatabaseParameter("@Meisai_Gyo_Nbr", DbDataType.Real) With {.Value = ent.MeisaiGyoNumber})
            command.Parameters.Add(New DatabaseParameter("@Uchiwake_Nbr", DbDataType.Int) With {.Value = ent.UchiwakeNumber})
            command.Parameters.Add(New DatabaseParameter("@Common_Code", DbDataType.Int) With {.Value = ent.CommonCode})
            command.Parameters.Add(New DatabaseParameter("@Meisyo", DbDataType.Int) With {.Value = ent.Meisyo})
            command.Parameters.Add(New DatabaseParameter("@Kikaku", DbDataType.Int) With {.Value = ent.Kikaku})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo", DbDataType.Int) With {.Value = ent.Tekiyo})
            ' Suryo, Tanka, Kingaku, Kouseihi and Tanka_Tokyo are sent as Money.
            command.Parameters.Add(New DatabaseParameter("@Suryo", DbDataType.Money) With {.Value = ent.Suryo})
            command.Parameters.Add(New DatabaseParameter("@Tani_Code", DbDataType.Int) With {.Value = ent.TaniCode})
            command.Parameters.Add(New DatabaseParameter("@Tani_Name", DbDataType.Int) With {.Value = ent.TaniName})
            command.Parameters.Add(New DatabaseParameter("@Tanka", DbDataType.Money) With {.Value = ent.Tanka})
            command.Parameters.Add(New DatabaseParameter("@Kingaku", DbDataType.Money) With {.Value = ent.Kingaku})
            command.Parameters.Add(New DatabaseParameter("@Kouseihi", DbDataType.Money) With {.Value = ent.Kouseihi})
            command.Parameters.Add(New DatabaseParameter("@Meisyo_Tokyo", DbDataType.Int) With {.Value = ent.MeisyoTokyo})
            command.Parameters.Add(New DatabaseParameter("@Kikaku_Tokyo", DbDataType.Int) With {.Value = ent.KikakuTokyo})
            command.Parameters.Add(New DatabaseParameter("@Tekiyo_Tokyo", DbDataType.Int) With {.Value = ent.TekiyoTokyo})
            command.Parameters.Add(New DatabaseParameter("@Tanka_Tokyo", DbDataType.Money) With {.Value = ent.TankaTokyo})
            command.Parameters.Add(New DatabaseParameter("@Bikou1", DbDataType.Int) With {.Value = ent.Bikou1})
            command.Parameters.Add(New DatabaseParameter("@Bikou2", DbDataType.Int) With {.Value = ent.Bikou2})
            command.Parameters.Add(New DatabaseParameter("@Bikou3", DbDataType.Int) With {.Value = ent.Bikou3})
            command.Parameters.Add(New DatabaseParameter("@ZappiHosei", DbDataType.Int) With {.Value = ent.ZappiHosei})
            ' InsertId and UpdateId are read from ent here, not from UserInfo.AccountId, so the
            ' caller must set them on the entity.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.Int) With {.Value = ent.InsertId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.Int) With {.Value = ent.UpdateId})
        End Sub

#End Region

#Region "単価特定条件設定"

        ''' <summary>
        ''' Inserts one unit price condition row into wk_kj_tanka_tokutei. A failure is logged and
        ''' rethrown.
        ''' </summary>
        Friend Function InsertUnitPriceSpecificationConditionSetting(ByVal ent As KoujiTankaTokuteiEntity) As Integer
            ' Same flow as the other inserts. Each call writes one condition row, and the caller
            ' adds several rows by calling it repeatedly.
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertUnitPriceSpecificationConditionSettingCommandText(ent)
            SetInsertUnitPriceSpecificationConditionSettingSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' The column list and the Values list match by position, and the setter adds its
        ''' parameters in the same order, ending with the two ids.
        ''' </summary>
        Private Function GetInsertUnitPriceSpecificationConditionSettingCommandText(ByVal ent As KoujiTankaTokuteiEntity) As String
            Dim sql As New StringBuilder

            sql.Append("Insert Into wk_kj_tanka_tokutei (")
            sql.Append("   contract_id, work_kbn, type_nbr, kouji_nbr, ")
            sql.Append("   kouji_meisai_nbr, kouji_meisai_nbr_subID, ")
            sql.Append("   uchiwake_nbr, sequence, common_code, local_code, ")
            sql.Append("   type_id, type_name, setting_id, setting_name, setting_value, ")
            sql.Append("   insert_id, update_id ")
            sql.Append(") Values (")
            sql.Append("   ?Contract_Id, ?Work_Kbn, ?Type_Nbr, ?Kouji_Nbr, ")
            sql.Append("   ?Kouji_Meisai_Nbr, ?Kouji_Meisai_Nbr_SubID, ")
            sql.Append("   ?Uchiwake_Nbr, ?Sequence, ?Common_Code, ?Local_Code, ")
            sql.Append("   ?Type_Id, ?Type_Name, ?Setting_Id, ?Setting_Name, ?Setting_Value, ")
            sql.Append("	?InsertId, ?UpdateId ")
            sql.Append(") ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' Every value is copied from KoujiTankaTokuteiEntity, including the two ids.
        ''' Kouji_Meisai_Nbr, its SubID, Sequence and SettingId are sent as Real.
        ''' </summary>
        Private Sub SetInsertUnitPriceSpecificationConditionSettingSQLParameter(ByRef command As DatabaseCommand, ByVal ent As KoujiTankaTokuteiEntity)
            command.Parameters.Clear()
            command.Parameters.Add(New DatabaseParameter("@Contract_Id", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@Work_Kbn", DbDataType.Int) With {.Value = ent.WorkKubun})
            command.Parameters.Add(New DatabaseParameter("@Type_Nbr", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Nbr", DbDataType.Int) With {.Value = ent.KoujiNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Meisai_Nbr", DbDataType.Real) With {.Value = ent.KoujiMeisaiNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Meisai_Nbr_SubID", DbDataType.Real) With {.Value = ent.KoujiMeisaiNumberSubID})
            command.Parameters.Add(New DatabaseParameter("@Uchiwake_Nbr", DbDataType.Int) With {.Value = ent.UchiwakeNumber})
            command.Parameters.Add(New DatabaseParameter("@Sequence", DbDataType.Real) With {.Value = ent.Sequence})
            command.Parameters.Add(New DatabaseParameter("@Common_Code", DbDataType.Int) With {.Value = ent.CommonCode})
            command.Parameters.Add(New DatabaseParameter("@Local_Code", DbDataType.Int) With {.Value = ent.LocalCode})
            command.Parameters.Add(New DatabaseParameter("@Type_Id", DbDataType.Int) With {.Value = ent.TypeId})
            command.Parameters.Add(New DatabaseParameter("@Type_Name", DbDataType.Int) With {.Value = ent.TypeName})
            command.Parameters.Add(New DatabaseParameter("@Setting_Id", DbDataType.Real) With {.Value = ent.SettingId})
            command.Parameters.Add(New DatabaseParameter("@Setting_Name", DbDataType.Int) With {.Value = ent.SettingName})
            command.Parameters.Add(New DatabaseParameter("@Setting_Value", DbDataType.Int) With {.Value = ent.SettingValue})
            ' InsertId and UpdateId are read from ent, so the caller must set them.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.Int) With {.Value = ent.InsertId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.Int) With {.Value = ent.UpdateId})
        End Sub

#End Region

#Region "単価一覧"

        ''' <summary>
        ''' Inserts one unit price list row into wk_kj_tanka_ichiran. A failure is logged and
        ''' rethrown.
        ''' </summary>
        Friend Function InsertUnitPriceList(ByVal ent As KoujiTankaIchiranEntity) As Integer
            ' Same flow as the other inserts: one price list row per call through the shared
            ' InsertCommand.
            Me.InsertCommand.CommandType = CommandType.Text
            Me.InsertCommand.CommandText = Me.GetInsertUnitPriceListCommandText(ent)
            SetInsertUnitPriceListSQLParameter(Me.InsertCommand, ent)

            'SQL実行
            Dim returnValue As Integer = 0
            Try
                returnValue = Me.InsertData()
            Catch ex As Exception
                Logger.WriteError(ex, Me.InsertCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        Private Function GetInsertUnitPriceListCommandText(ByVal ent As KoujiTankaIchiranEntity) As String
            Dim sql As New StringBuilder

            ' The column list and the Values list are matched by position. Keep them and
            ' SetInsertUnitPriceListSQLParameter in step.
            sql.Append("Insert Into wk_kj_tanka_ichiran (")
            sql.Append("   contract_id, work_kbn, type_nbr, kouji_nbr, ")
            sql.Append("   tanka_code, common_code, meisyo, kikaku1, kikaku2, ")
            sql.Append("   tani_code, tani_name, tanka, ")
            sql.Append("   tokusyu_syukei, syukei_kbn, bikou, ")
            sql.Append("   insert_id, update_id ")
            sql.Append(") Values (")
            sql.Append("   ?Contract_Id, ?Work_Kbn, ?Type_Nbr, ?Kouji_Nbr, ")
            ' ?common_code comes after ?Tanka_Code here, in the same place as common_code after
            ' tanka_code in the column list. Its name is lower case, unlike the other placeholders
            ' in this statement.
            sql.Append("   ?Tanka_Code, ?common_code, ?Meisyo, ?Kikaku1, ?Kikaku2, ")
            sql.Append("   ?Tani_Code, ?Tani_Name, ?Tanka, ")
            sql.Append("   ?Tokusyu_Syukei, ?Syukei_Kbn, ?Bikou, ")
            sql.Append("	?InsertId, ?UpdateId ")
            sql.Append(") ")

            Dim CommandText As String
            CommandText = sql.ToString

            Return CommandText
        End Function

        ''' <summary>
        ''' Every value, including InsertId and UpdateId, comes from the KoujiTankaIchiranEntity
        ''' passed in, so the caller must fill all of them before the call.
        ''' </summary>
        Private Sub SetInsertUnitPriceListSQLParameter(ByRef command As DatabaseCommand, ByVal ent As KoujiTankaIchiranEntity)
            command.Parameters.Clear()

            command.Parameters.Add(New DatabaseParameter("@Contract_Id", DbDataType.Int) With {.Value = ent.ContractId})
            command.Parameters.Add(New DatabaseParameter("@Work_Kbn", DbDataType.Int) With {.Value = ent.WorkKubun})
            command.Parameters.Add(New DatabaseParameter("@Type_Nbr", DbDataType.Int) With {.Value = ent.TypeNumber})
            command.Parameters.Add(New DatabaseParameter("@Kouji_Nbr", DbDataType.Int) With {.Value = ent.KoujiNumber})
            command.Parameters.Add(New DatabaseParameter("@common_code", DbDataType.Int) With {.Value = ent.common_code})
            command.Parameters.Add(New DatabaseParameter("@Tanka_Code", DbDataType.Int) With {.Value = ent.TankaCode})
            command.Parameters.Add(New DatabaseParameter("@Meisyo", DbDataType.Int) With {.Value = ent.Meisyo})
            command.Parameters.Add(New DatabaseParameter("@Kikaku1", DbDataType.Int) With {.Value = ent.Kikaku1})
            command.Parameters.Add(New DatabaseParameter("@Kikaku2", DbDataType.Int) With {.Value = ent.Kikaku2})
            command.Parameters.Add(New DatabaseParameter("@Tani_Code", DbDataType.Int) With {.Value = ent.TaniCode})
            command.Parameters.Add(New DatabaseParameter("@Tani_Name", DbDataType.Int) With {.Value = ent.TaniName})
            command.Parameters.Add(New DatabaseParameter("@Tanka", DbDataType.Money) With {.Value = ent.Tanka})
            command.Parameters.Add(New DatabaseParameter("@Tokusyu_Syukei", DbDataType.Int) With {.Value = ent.TokusyuSyukei})
            command.Parameters.Add(New DatabaseParameter("@Syukei_Kbn", DbDataType.Int) With {.Value = ent.SyukeiKbn})
            command.Parameters.Add(New DatabaseParameter("@Bikou", DbDataType.Int) With {.Value = ent.Bikou})
            ' InsertId and UpdateId are read from ent, so the caller must set them.
            command.Parameters.Add(New DatabaseParameter("@InsertId", DbDataType.Int) With {.Value = ent.InsertId})
            command.Parameters.Add(New DatabaseParameter("@UpdateId", DbDataType.Int) With {.Value = ent.UpdateId})
        End Sub

#End Region

#Region "工種マスタ取得"

        ''' <summary>
        ''' identityId is passed ByRef but is only read, so the caller's variable is left as it was.
        ''' </summary>
        Friend Function FillKindOfConstructionMaster(ByVal data As DataTable, ByVal ent As PdfImportEntity, ByRef identityId As String) As Integer
            ' Fills data with ma_division rows that match identityId, ent.EstimateDivision and
            ' ent.TypeNumber, and whose name contains ent.KindOfConstructionName. The rows are
            ' further limited by the date rule in the text builder.
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetKindOfConstructionMasterCommandText(ent)
            SetKindOfConstructionMasterSQLParameter(Me.SelectCommand, ent, identityId)

            'SQL実行
            Dim returnValue As Integer = 0

            Try
                ' As with the agency fill, data is ByVal. A Nothing argument gets a local table,
                ' and the caller sees only the returned number.
                If data Is Nothing Then
                    data = New DataTable
                Else
                    ' Rows already in data are removed only when DataTableClear is True.
                    If Me.DataTableClear = True Then
                        data.Clear()
                    End If
                End If

                ' The value Fill returns is passed back as-is.
                ' GetKindOfConstructionMasterDataCount returns this value as its count.
                returnValue = Me.Fill(data)

            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Builds the same text and parameters as FillKindOfConstructionMaster but fills a new
        ''' table. DataTableClear plays no part, and the caller owns the returned table.
        ''' </summary>
        Friend Function GetKindOfConstructionMasterData(ByVal ent As PdfImportEntity, ByRef identityId As String) As DataTable
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetKindOfConstructionMasterCommandText(ent)
            SetKindOfConstructionMasterSQLParameter(Me.SelectCommand, ent, identityId)

            'SQL実行
            Dim returnValue As New DataTable

            Try
                Me.Fill(returnValue)
            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Delegates to FillKindOfConstructionMaster with a throwaway table. Logging happens there,
        ''' so this Catch only rethrows.
        ''' </summary>
        Friend Function GetKindOfConstructionMasterDataCount(ByVal ent As PdfImportEntity, ByRef identityId As String) As Integer
            Dim returnValue As Integer = 0

            Try
                Dim tmp As New DataTable
                ' The full query runs into a throwaway table only to get the count, so all
                ' matching rows are fetched.
                returnValue = Me.FillKindOfConstructionMaster(tmp, ent, identityId)
                tmp.Dispose()
            Catch ex As Exception
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' The four equality and Like conditions stay fixed, and only the date part depends on
        ''' ent.TargetDate. For example, an empty TargetDate gives text with no ?TargetDate and four
        ''' parameters, while any other value gives two ?TargetDate uses and five parameters.
        ''' </summary>
        Private Function GetKindOfConstructionMasterCommandText(ByVal ent As PdfImportEntity) As String
            Dim sql As New StringBuilder

            ' There is no Order By, so when several rows match, their order is whatever the
            ' database returns.
            sql.Append("Select * From ma_division ")
            sql.Append("Where identity_id = ?IdentityId ")
            sql.Append("  And work_division = ?WorkDivision ")
            sql.Append("  And type_number = ?TypeNumber ")
            sql.Append("  And division_name like ?DivisionName ")
            ' Without a target date, the date window is replaced by a match on the fixed end date
            ' in the literal, so rows with any other end date are left out. This test and the one
            ' in SetKindOfConstructionMasterSQLParameter must stay the same, so ?TargetDate gets a
            ' parameter exactly when the text uses it.
            If Not ent.TargetDate.Equals(String.Empty) Then
                sql.Append("  And apply_date_start <= ?TargetDate ")
                sql.Append("  And apply_date_end >= ?TargetDate ")
            Else
                sql.Append("  And apply_date_end = '9999/03/31' ")
            End If

            Dim CommandText As String
            CommandText = sql.ToString
            Return CommandText
        End Function

        ''' <summary>
        ''' ent.TargetDate must not be Nothing. Calling Equals on it here, and in the text builder,
        ''' would raise NullReferenceException before the query runs.
        ''' </summary>
        Private Sub SetKindOfConstructionMasterSQLParameter(ByRef command As DatabaseCommand, ByVal ent As PdfImportEntity, ByRef identityId As String)
            command.Parameters.Clear()
            command.Parameters.Add(New DatabaseParameter("@IdentityId", DbDataType.Int) With {.Value = identityId})
            command.Parameters.Add(New DatabaseParameter("@WorkDivision", DbDataType.Int) With {.Value = ent.EstimateDivision})
            command.Parameters.Add(New DatabaseParameter("@TypeNumber", DbDataType.Int) With {.Value = ent.TypeNumber})
            ' The name is wrapped in % on both sides, so every division whose name contains it
            ' matches. For example, Road becomes %Road%. An empty name becomes %% and matches
            ' every name, and a % or _ inside the name acts as a wildcard.
            command.Parameters.Add(New DatabaseParameter("@DivisionName", DbDataType.VarChar) With {.Value = "%" & ent.KindOfConstructionName & "%"})
            ' Adds ?TargetDate only under the same condition that put the date window into the
            ' command text in GetKindOfConstructionMasterCommandText.
            If Not ent.TargetDate.Equals(String.Empty) Then
                command.Parameters.Add(New DatabaseParameter("@TargetDate", DbDataType.VarChar) With {.Value = ent.TargetDate})
            End If
        End Sub

#End Region

#Region "部課マスタ取得"

        ''' <summary>
        ''' identityId and divisionName are passed ByRef but are only read, so the caller's
        ''' variables are left as they were.
        ''' </summary>
        Friend Function FillGetDivisonMasterName(ByVal data As DataTable, ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String) As Integer
            ' Fills data from ma_division, taking the name to match from the divisionName argument
            ' instead of from ent. Only seven named columns are returned, not every column.
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetGetDivisonMasterNameCommandText(ent)
            SetGetDivisonMasterNameSQLParameter(Me.SelectCommand, ent, identityId, divisionName)

            'SQL実行
            Dim returnValue As Integer = 0

            Try
                If data Is Nothing Then
                    data = New DataTable
                Else
                    ' Rows already in data are removed only when DataTableClear is True.
                    If Me.DataTableClear = True Then
                        data.Clear()
                    End If
                End If

                returnValue = Me.Fill(data)

            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Builds the same text and parameters as FillGetDivisonMasterName and returns a new table.
        ''' The caller owns that table, and DataTableClear has no effect.
        ''' </summary>
        Friend Function GetGetDivisonMasterNameData(ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String) As DataTable
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetGetDivisonMasterNameCommandText(ent)
            SetGetDivisonMasterNameSQLParameter(Me.SelectCommand, ent, identityId, divisionName)

            'SQL実行
            Dim returnValue As New DataTable

            Try
                Me.Fill(returnValue)
            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Delegates to FillGetDivisonMasterName with a temporary table. That method has already
        ''' logged any failure, so this Catch only rethrows.
        ''' </summary>
        Friend Function GetGetDivisonMasterNameDataCount(ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String) As Integer
            Dim returnValue As Integer = 0

            Try
                Dim tmp As New DataTable
                ' The full query runs into a throwaway table only to get the count.
                returnValue = Me.FillGetDivisonMasterName(tmp, ent, identityId, divisionName)
                tmp.Dispose()
            Catch ex As Exception
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' A fixed list of seven columns under the alias md is selected instead of Select *.
        ''' Callers get the same columns even if ma_division gains more.
        ''' </summary>
        Private Function GetGetDivisonMasterNameCommandText(ByVal ent As PdfImportEntity) As String
            Dim sql As New StringBuilder

            sql.Append("Select ")
            sql.Append("	md.identity_id, ")
            sql.Append("	md.work_division, md.type_number, ")
            sql.Append("	md.division_number, md.division_name, ")
            sql.Append("	md.apply_date_start, md.apply_date_end ")
            sql.Append("From ma_division md ")
            sql.Append("Where md.identity_id = ?IdentityId ")
            sql.Append("  And md.type_number = ?TypeNumber ")
            sql.Append("  And md.work_division = ?WorkDivision ")
            sql.Append("  And md.division_name Like ?DivisionName ")
            ' Same rule as the work category lookup: with an empty TargetDate only rows with the
            ' fixed end date in the literal match. Keep this test in step with
            ' SetGetDivisonMasterNameSQLParameter.
            If Not ent.TargetDate.Equals(String.Empty) Then
                sql.Append("  And md.apply_date_start <= ?TargetDate ")
                sql.Append("  And md.apply_date_end >= ?TargetDate ")
            Else
                sql.Append("  And md.apply_date_end = '9999/03/31' ")
            End If

            Dim CommandText As String
            CommandText = sql.ToString
            Return CommandText
        End Function

        ''' <summary>
        ''' ent is ByRef here, unlike the sibling setters, but it is only read. Like identityId and
        ''' divisionName, the caller's reference stays as it was.
        ''' </summary>
        Private Sub SetGetDivisonMasterNameSQLParameter(ByRef command As DatabaseCommand, ByRef ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String)
            command.Parameters.Clear()
            command.Parameters.Add(New DatabaseParameter("@IdentityId", DbDataType.Int) With {.Value = identityId})
            command.Parameters.Add(New DatabaseParameter("@WorkDivision", DbDataType.Int) With {.Value = ent.EstimateDivision})
            command.Parameters.Add(New DatabaseParameter("@TypeNumber", DbDataType.Int) With {.Value = ent.TypeNumber})
            ' Same substring match as the work category lookup. An empty divisionName matches
            ' every division that also passes the other conditions.
            command.Parameters.Add(New DatabaseParameter("@DivisionName", DbDataType.VarChar) With {.Value = "%" & divisionName & "%"})
            ' Adds ?TargetDate only when GetGetDivisonMasterNameCommandText put the date window
            ' into the text.
            If Not ent.TargetDate.Equals(String.Empty) Then
                command.Parameters.Add(New DatabaseParameter("@TargetDate", DbDataType.VarChar) With {.Value = ent.TargetDate})
            End If
        End Sub

#End Region

#Region "DIVISION値変換"

        ''' <summary>
        ''' Looks up the division_number of ma_division rows whose name contains divisionName and
        ''' that are valid on TargetDate. identityId and divisionName are only read.
        ''' </summary>
        Friend Function FillRegionCorrection(ByVal data As DataTable, ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String) As Integer
            ' The text and parameters are set together on SelectCommand from this region's
            ' helpers, whose text always holds the date window.
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetRegionCorrectionCommandText(ent)
            SetRegionCorrectionSQLParameter(Me.SelectCommand, ent, identityId, divisionName)

            'SQL実行
            Dim returnValue As Integer = 0

            Try
                ' data is ByVal, so the table created for a Nothing argument stays local. A caller
                ' passing Nothing gets only the returned number.
                If data Is Nothing Then
                    data = New DataTable
                Else
                    ' Rows already in data are removed only when DataTableClear is True.
                    If Me.DataTableClear = True Then
                        data.Clear()
                    End If
                End If

                ' The value Fill returns is returned unchanged. GetRegionCorrectionDataCount uses
                ' it as its count.
                returnValue = Me.Fill(data)

            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns a new one-column table of division_number values. It holds one row for each
        ''' division that matches, and none when nothing matches.
        ''' </summary>
        Friend Function GetRegionCorrectionData(ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String) As DataTable
            Me.SelectCommand.CommandType = CommandType.Text
            Me.SelectCommand.CommandText = Me.GetRegionCorrectionCommandText(ent)
            SetRegionCorrectionSQLParameter(Me.SelectCommand, ent, identityId, divisionName)

            'SQL実行
            Dim returnValue As New DataTable

            Try
                Me.Fill(returnValue)
            Catch ex As Exception
                Logger.WriteError(ex, Me.SelectCommand)
                Throw ex
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Delegates to FillRegionCorrection with a temporary table. Logging happens there, so this
        ''' Catch only rethrows.
        ''' </summary>
        Friend Function GetRegionCorrectionDataCount(ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String) As Integer
            Dim returnValue As Integer = 0

            Try
                Dim tmp As New DataTable
                ' The full query runs into a throwaway table only to get the count.
                returnValue = Me.FillRegionCorrection(tmp, ent, identityId, divisionName)
                tmp.Dispose()
            Catch ex As Exception
                Throw ex
            End Try
            Return returnValue
        End Function

        Private Function GetRegionCorrectionCommandText(ByVal ent As PdfImportEntity) As String
            Dim sql As New StringBuilder

            ' Only division_number is returned. There is no Order By, so with several matching
            ' names the row order is not fixed.
            sql.Append("Select md.division_number ")
            sql.Append("From ma_division md ")
            sql.Append("Where md.identity_id = ?IdentityId ")
            sql.Append("  And md.type_number = ?TypeNumber ")
            ' Unlike the other two ma_division lookups, this text has no work_division condition.
            ' Rows from any work division can match as long as the identity, type number, name and
            ' dates fit.
            sql.Append("  And md.division_name Like ?DivisionName ")
            ' Unlike the other two ma_division lookups, this one has no branch for an empty
            ' TargetDate. The window is always applied, and whatever TargetDate holds is compared
            ' as it is.
            sql.Append("  And md.apply_date_start <= ?TargetDate ")
            sql.Append("  And md.apply_date_end >= ?TargetDate ")

            Dim CommandText As String
            CommandText = sql.ToString
            Return CommandText
        End Function

        ''' <summary>
        ''' Builds the parameters for the region query. For example, a divisionName of North becomes
        ''' %North%, so a division named NorthEast also matches, and each match adds a row to the
        ''' result.
        ''' </summary>
        Private Sub SetRegionCorrectionSQLParameter(ByRef command As DatabaseCommand, ByVal ent As PdfImportEntity, ByRef identityId As String, ByRef divisionName As String)
            command.Parameters.Clear()
            command.Parameters.Add(New DatabaseParameter("@IdentityId", DbDataType.Int) With {.Value = identityId})
            command.Parameters.Add(New DatabaseParameter("@WorkDivision", DbDataType.Int) With {.Value = ent.EstimateDivision})
            command.Parameters.Add(New DatabaseParameter("@TypeNumber", DbDataType.Int) With {.Value = ent.TypeNumber})
            ' Substring match on the name. Several divisions can match, and each one adds a row to
            ' the result.
            command.Parameters.Add(New DatabaseParameter("@DivisionName", DbDataType.VarChar) With {.Value = "%" & divisionName & "%"})
            ' TargetDate is added on every call, which matches the text builder: its two
            ' ?TargetDate placeholders are always present.
            command.Parameters.Add(New DatabaseParameter("@TargetDate", DbDataType.VarChar) With {.Value = ent.TargetDate})
        End Sub

#End Region

    End Class

End Namespace
