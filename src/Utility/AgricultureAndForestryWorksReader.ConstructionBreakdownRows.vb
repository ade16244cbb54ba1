' Reads the construction breakdown section of a sheet through _npo and turns it into header and
' detail entities. GetConstructionHeader reads the title row and the line or two below it. It
' appends one KoujiSekoUchiwakeEntity to _constHeader and stores the breakdown number in
' _uchiwakeNumber. GetConstructionDetail then reads one item per call, spread over several sheet
' rows, and appends it to _constDetail stamped with that _uchiwakeNumber, so the header call must
' come first. It also moves the caller's row forward past the rows it used. Hent supplies the
' KoujiNumber, WorkKubun and TypeNumber keys shared by both entities.
Imports System.Data.SqlClient
Imports Tortalix.Standard
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Entities

Namespace Utility
	Partial Public Class AgricultureAndForestryWorksReader
		Implements IDisposable




		''' <summary>
		''' 工事区分が構築のとき、工事名称、工事内訳の取得を行う
		''' </summary>
		''' <param name="row"></param>
		''' <param name="columnindex"></param>
		''' <returns></returns>
		Private Function GetConstructionHeader(row As Integer, columnindex As ConstructinColumnIndex) As Boolean
			Dim ret As Boolean = True
			Dim KoujiUchiwake As KoujiSekoUchiwakeEntity
			Dim Wk As String = String.Empty
			Dim StartRow As Integer = 4

			Try
				' When ConstStartRow is 8 or less, StartRow stays 4; otherwise the description
				' line is taken to sit just above the given row.
				If columnindex.ConstStartRow > 8 Then
					StartRow = row - 1
				End If
				Wk = StrConv(_npo.GetCellString(_TitleRow, 2, True, True), VbStrConv.Narrow)
				'工事内訳の""続き""は無視する
				If InStr(Wk, "続き") > 0 Then
					Exit Try
				Else
					' The header is added to _constHeader before any parsing, so if a later step
					' throws, a partly filled entry stays in the list.
					KoujiUchiwake = New KoujiSekoUchiwakeEntity With {
					 .KoujiNumber = Hent.KoujiNumber,
					 .WorkKubun = Hent.WorkKubun,
					  .TypeNumber = Hent.TypeNumber}
					KoujiUchiwake.KoujiNumber = Hent.KoujiNumber
					_constHeader.Add(KoujiUchiwake)
				End If

				' After StrConv Narrow, full-width brackets become "(", so the breakdown number is
				' the text before the first "(" or, failing that, before "】". _uchiwakeNumber is
				' read by every later GetConstructionDetail call.
				Dim pos As Integer = InStr(Wk, "(")
				If pos = 0 Then
					pos = InStr(Wk, "】")
				End If
				Wk = Substring(Wk, 1, pos - 2)
				KoujiUchiwake.UchiwakeNumber = Wk
				_uchiwakeNumber = Wk

				' With a gap of more than one row below the title, the description is the first
				' non-empty cell of the two rows after it, and StartRow moves there so the spec
				' and remarks offsets below count from that line.
				If StartRow - _TitleRow > 1 Then
					Wk = _npo.GetCellString(_TitleRow + 1, 2, True, False)
					StartRow = _TitleRow + 1
					If Wk.Equals(String.Empty) Then
						Wk = _npo.GetCellString(_TitleRow + 2, 2, True, False)
						StartRow = _TitleRow + 2
					End If
				Else
					Wk = _npo.GetCellString(StartRow, 2, True, False)
				End If

				Dim wkstart As Integer = 0
				Dim Wklen As Integer = 0
				Dim Result(10) As String
				Dim Cnt As Integer = 0
				Dim Toujitupos As Integer = 0
				' A "当り" in the line selects the token layouts in the first branch below; without
				' it, the layouts in the Else branch are used.
				Toujitupos = InStr(Wk, "当り")

				For i As Integer = 0 To Wk.Length - 1	'半角・全角スペース以外の文字を取得
					If Substring(Wk, i, 1) = " " OrElse Substring(Wk, i, 1) = "　" Then
						' Each token is stored when the next space is reached, and a stored token
						' starts with the space that came before it, hence the Trim calls later.
						' Result has 11 slots, so a line with more tokens throws; the exception is
						' logged and the function still returns True.
						If Not Substring(Wk, wkstart, Wklen) = " " AndAlso Not Substring(Wk, wkstart, Wklen) = "　" Then
							Result(Cnt) = Substring(Wk, wkstart, Wklen)
							Cnt += 1
						End If
						wkstart = i
						Wklen = 1
					Else
						Wklen += 1
					End If
				Next

				If Toujitupos > 0 Then
					' Three tokens are name, quantity and unit. The spec then comes from the next
					' row, or the row after it, but only while those rows lie above ConstStartRow.
					If Cnt = 3 Then
						If Not String.IsNullOrEmpty(Result(0)) Then
							KoujiUchiwake.Meisyo = Trim(Result(0))
						End If

						If columnindex.ConstStartRow - StartRow > 2 Then
							KoujiUchiwake.Kikaku = _npo.GetCellString(StartRow + 1, 2, True, False)
						End If
						If KoujiUchiwake.Kikaku.Equals(String.Empty) Then

							If columnindex.ConstStartRow - StartRow > 3 Then
								KoujiUchiwake.Kikaku = _npo.GetCellString(StartRow + 2, 2, True, False)
							End If
						End If

						If Not String.IsNullOrEmpty(Result(1)) Then
							KoujiUchiwake.Suryo = CDbl(Result(1))
						End If
						If Not String.IsNullOrEmpty(Result(2)) Then
							KoujiUchiwake.TaniName = Trim(Result(2))
						End If
					ElseIf Cnt = 4 Then
						If Not String.IsNullOrEmpty(Result(0)) Then
							KoujiUchiwake.Meisyo = Trim(Result(0))
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(1)) Then
							KoujiUchiwake.Kikaku = Trim(Result(1))
							Cnt += 1
						End If

						If columnindex.ConstStartRow - StartRow > 2 Then
							KoujiUchiwake.Tekiyo = _npo.GetCellString(StartRow + 1, 2, True, False)
						End If
						If KoujiUchiwake.Tekiyo.Equals(String.Empty) Then
							If columnindex.ConstStartRow - StartRow > 3 Then
								KoujiUchiwake.Tekiyo = _npo.GetCellString(StartRow + 2, 2, True, False)
							End If
						End If

						If Not String.IsNullOrEmpty(Result(2)) Then
							KoujiUchiwake.Suryo = CDbl(Result(2))
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(3)) Then
							KoujiUchiwake.TaniName = Trim(Result(3))
							Cnt += 1
						End If
					ElseIf Cnt > 4 Then
						If Not String.IsNullOrEmpty(Result(0)) Then
							KoujiUchiwake.Meisyo = Trim(Result(0))
						End If

						If Not String.IsNullOrEmpty(Result(1)) Then
							Wk = Trim(Result(1))
							' With more than four tokens, the middle ones become the spec. For
							' example, Cnt = 6 gives the name from token 0, the spec from tokens 1
							' to 3 joined by spaces, the quantity from token 4 and the unit from
							' token 5. CDbl throws on a non-numeric quantity.
							For i As Integer = 2 To Cnt - 3
								Wk += " " & Trim(Result(i))
							Next
							KoujiUchiwake.Kikaku = Wk
						End If

						If columnindex.ConstStartRow - StartRow > 2 Then
							KoujiUchiwake.Tekiyo = _npo.GetCellString(StartRow + 1, 2, True, False)
						End If

						If KoujiUchiwake.Tekiyo.Equals(String.Empty) Then
							If columnindex.ConstStartRow - StartRow > 3 Then
								KoujiUchiwake.Tekiyo = _npo.GetCellString(StartRow + 2, 2, True, False)
							End If
						End If

						If Not String.IsNullOrEmpty(Result(Cnt - 2)) Then
							KoujiUchiwake.Suryo = CDbl(Result(Cnt - 2))
						End If
						If Not String.IsNullOrEmpty(Result(Cnt - 1)) Then
							KoujiUchiwake.TaniName = Trim(Result(Cnt - 1))
						End If
					End If
				Else
					If Cnt = 3 Then
						' Cnt is reused here as a read cursor. It advances only past non-empty
						' slots, so filling stops at the first empty token.
						Cnt = 0
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.Meisyo = Result(Cnt)
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.Suryo = CDbl(Result(Cnt))
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.TaniName = Trim(Result(Cnt))
							Cnt += 1
						End If
					Else

						'名称、規格、適用、数量、単位
						Cnt = 0
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.Meisyo = Result(Cnt)
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.Kikaku = Result(Cnt)
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.Tekiyo = Result(Cnt)
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.Suryo = CDbl(Result(Cnt))
							Cnt += 1
						End If
						If Not String.IsNullOrEmpty(Result(Cnt)) Then
							KoujiUchiwake.TaniName = Trim(Result(Cnt))
							Cnt += 1
						End If
					End If
				End If

			Catch ex As Exception
				' Errors are only logged; ret is never set False, so the caller gets True even
				' when parsing failed.
				Logger.WriteError(ex)
			End Try
			Return ret
		End Function

		''' <summary>
		''' 林産から読込む
		''' </summary>
		''' <param name="number">明細行番号</param>
		''' <param name="row">現在のシート行数</param>
		''' <returns></returns>
		Private Function GetConstructionDetail(number As Integer, ByRef row As Integer, columnindex As ConstructinColumnIndex) As Boolean
			' Returns True only when an item was added to _constDetail. It returns False for a
			' blank row, a note row, a "Y" marker, or any exception. The offset i counts the extra
			' rows this item takes up below row.
			Dim ret As Boolean = True
			Dim KoujiDetail As KoujiSekouUchiwakeDEntity
			Dim Wk, Wk2 As String
			Dim Wk1 As String = String.Empty

			'冬季加算ようwork
			Dim TekiyoF As String = String.Empty
			Dim KikakuF As String = String.Empty
			Dim UnitF As String = String.Empty
			Dim SuryouF As String = String.Empty
			Dim ItemPriceF As String = String.Empty
			Dim Bikou1 As String = String.Empty

			Dim i As Integer = 0

			Try	'空白行の場合があるので

				_SkipFlg = False

				i = 1
				' An empty spec cell ends the item at once, and row is left unchanged.
				Wk = _npo.GetCellString(row, columnindex.Standard, True, False)
				If Wk.Equals(String.Empty) Then
					ret = False
					Exit Try
				Else

					'規格のところに名称の一部が入ってくる場合あり
					'それを見つける必要あり
					'「1mm以上3mmまで」とかがある
					'ex "タール碍子(780℃溶融亜鉛「めっき2種同等品」)　　　　　　yes yes  1 　ｔ"
					'適用の前に数個の空白がある
					If InStr(Wk, Space(5)) > 0 Then
						Dim p, len As Integer
						Dim Wk3, Wk4 As String
						' Shortens the first run of five or more spaces to two. For example, "ABC"
						' + 7 spaces + "yes" gives p = 4 and len = 7; removing the seven spaces
						' and inserting two at index 3 gives "ABC  yes". Replace removes every run
						' of exactly len half-width spaces, not only the first.
						p = InStr(Wk, Space(5))
						wk3 = Wk
						len = 0
						For j As Integer = p To Wk.Length
							Wk4 = Mid(Wk, j, 1)
							If Not Wk4 = " " AndAlso Not Wk4 = "　" Then
								Exit For
							End If
							len += 1
						Next
						Wk = Replace(wk3, Space(len), String.Empty).Insert(p - 1, Space(2))
					End If
					If Wk.Length > 100 Then Wk = Left(Wk, 100)
					KoujiDetail = New KoujiSekouUchiwakeDEntity
					' A line starting with "※" or "[" is not an item. When the row below has no
					' unit and no price-table cell, row is moved one further so that line is
					' skipped as well.
					If Mid(Wk, 1, 1) = "※" Or Mid(Wk, 1, 1) = "[" Then
						ret = False
						_SkipFlg = True
						UnitF = _npo.GetCellString(row + i, columnindex.Unit, True, False)
						ItemPriceF = _npo.GetCellString(row + i, columnindex.ItemPrice, True, False)
						If UnitF.Equals(String.Empty) AndAlso ItemPriceF.Equals(String.Empty) Then
							row += 1
						End If

						Exit Try
					Else

						If _SkipFlg Then
							_SkipFlg = False
							ret = False
							Exit Try
						End If
					End If

					'補正係数確認　1:全角,2:半角,3:単位当たり数量
					Wk2 = _npo.GetCellString(row - 1, columnindex.ItemPrice, True, False)
					' The correction codes are read from the price-table cell of the row above.
					' The digits found are stored in ascending order; for example, "定:1" and "定:2"
					' together give "12".
					If InStr(Wk2, "定:1") > 0 Then
						If InStr(Wk2, "定:2") > 0 Then
							If InStr(Wk2, "定:3") > 0 Then
								KoujiDetail.ZappiHosei = "123"
							Else
								KoujiDetail.ZappiHosei = "12"
							End If
						Else
							KoujiDetail.ZappiHosei = "1"
						End If
					ElseIf InStr(Wk2, "定:2") Then
						If InStr(Wk2, "定:3") Then
							KoujiDetail.ZappiHosei = "23"
						Else
							KoujiDetail.ZappiHosei = "2"
						End If
					ElseIf InStr(Wk2, "定:3") Then
						KoujiDetail.ZappiHosei = "3"
					End If
					' When the next row has no price-table cell, the three price-table cells of
					' this row are joined together. A value of exactly "Y" drops the item without
					' adding it.
					Wk2 = _npo.GetCellString(row + i, columnindex.ItemPrice, True, True)
					If Wk2.Equals(String.Empty) Then
						Wk2 = _npo.GetCellString(row, columnindex.ItemPrice, True, False) + _npo.GetCellString(row, columnindex.ItemPrice + 1, True, False) + _npo.GetCellString(row, columnindex.ItemPrice + 2, True, False)
					End If

					If Wk2 = "Y" Then
						ret = False
						Exit Try
					End If

					KoujiDetail.Meisyo = Wk
					KoujiDetail.WorkKubun = Hent.WorkKubun
					KoujiDetail.TypeNumber = Hent.TypeNumber
					KoujiDetail.KoujiNumber = Hent.KoujiNumber
					KoujiDetail.UchiwakeNumber = _uchiwakeNumber
					KoujiDetail.MeisaiGyoNumber = number
					' The item is added before quantity, unit and price are read, so a failure
					' below still leaves it in _constDetail.
					_constDetail.Add(KoujiDetail)
					Wk = _npo.GetCellString(row + i, columnindex.Standard, True, False)

					'単価表番号
					Wk2 = ""
					For j As Integer = 0 To 2
						Wk2 += _npo.GetCellString(row + i, columnindex.ItemPrice + j, True, False)
					Next

					' For a full-width "Ｐ" entry, the price-table reference is read from the row
					' above it.
					If Wk2.StartsWith("Ｐ") Then	'価格転写なら行戻しに単価表が記載有り
						Wk2 = _npo.GetCellString(row + i - 1, columnindex.ItemPrice, True, False)
					End If

					'単価表番号スキップ
					Wk1 = _npo.GetCellString(row + i, columnindex.Quantity, True, False)
					' Up to two fully blank rows (spec, price table and quantity all empty) are
					' stepped over, each one moving i down a row.
					If Wk.Equals(String.Empty) AndAlso Wk2.Equals(String.Empty) AndAlso Wk1.Equals(String.Empty) Then
						i += 1
						Wk = _npo.GetCellString(row + i, columnindex.Standard, True, False)
						'単価表番号
						For j As Integer = 0 To 2
							Wk2 += _npo.GetCellString(row + i, columnindex.ItemPrice + j, True, False)
						Next
						Wk1 = _npo.GetCellString(row + i, columnindex.Quantity, True, False)
					End If
					If Wk.Equals(String.Empty) AndAlso Wk2.Equals(String.Empty) AndAlso Wk1.Equals(String.Empty) Then
						i += 1
						Wk = _npo.GetCellString(row + i, columnindex.Standard, True, False)
						'単価表番号
						For j As Integer = 0 To 2
							Wk2 += _npo.GetCellString(row + i, columnindex.ItemPrice + j, True, False)
						Next
					End If

					' "施" and "単" references are not kept as remarks; they are rebuilt into Bikou2
					' from ItemPriceF further below.
					If Wk2.StartsWith("施") OrElse Wk2.StartsWith("単") Then
						Wk2 = String.Empty
					End If

					TekiyoF = Wk
					BikoU1 = Wk2

					If InStr(TekiyoF, Space(5)) > 0 Then
						Dim p, len As Integer
						Dim Wk3, Wk4 As String
						p = InStr(TekiyoF, Space(5))
						wk3 = TekiyoF
						len = 0
						For j As Integer = p To TekiyoF.Length
							Wk4 = Mid(TekiyoF, j, 1)
							If Not Wk4 = " " AndAlso Not Wk4 = "　" Then
								Exit For
							End If
							len += 1
						Next
						TekiyoF = Replace(wk3, Space(len), String.Empty).Insert(p - 1, Space(2))
					End If
					If TekiyoF.Length > 100 Then TekiyoF = Left(TekiyoF, 100)

					' Unit and price table are then looked for further down, again skipping at
					' most two rows where both are empty. After that, the unit alone is searched
					' up to three more rows down.
					Wk = _npo.GetCellString(row + i, columnindex.Unit, True, False)
					Wk2 = _npo.GetCellString(row + i, columnindex.ItemPrice, True, False)
					If Wk.Equals(String.Empty) AndAlso Wk2.Equals(String.Empty) Then
						i += 1
						Wk = _npo.GetCellString(row + i, columnindex.Unit, True, False)						  '単位
						Wk2 = _npo.GetCellString(row + i, columnindex.ItemPrice, True, False)  '単価表番号
					End If
					If Wk.Equals(String.Empty) AndAlso Wk2.Equals(String.Empty) Then
						i += 1
						Wk = _npo.GetCellString(row + i, columnindex.Unit, True, False)						  '単位
						Wk2 = _npo.GetCellString(row + i, columnindex.ItemPrice, True, False)  '単価表番号
					End If


					UnitF = _npo.GetCellString(row + i, columnindex.Unit, True, False)
					If UnitF.Equals(String.Empty) Then
						i += 1
						UnitF = _npo.GetCellString(row + i, columnindex.Unit, True, False)
					End If
					If UnitF.Equals(String.Empty) Then
						i += 1
						UnitF = _npo.GetCellString(row + i, columnindex.Unit, True, False)
					End If
					If UnitF.Equals(String.Empty) Then
						i += 1
						UnitF = _npo.GetCellString(row + i, columnindex.Unit, True, False)
					End If
					KikakuF = _npo.GetCellString(row + i, columnindex.Standard, True, False)

					' When i did not move, the spec and remarks cells are the same cell; clearing
					' KikakuF stops the same text being stored twice.
					If TekiyoF.Equals(KikakuF) Then
						TekiyoF = KikakuF
						KikakuF = ""
					End If

					If InStr(KikakuF, Space(5)) > 0 Then
						Dim p, len As Integer
						Dim Wk3, Wk4 As String
						p = InStr(KikakuF, Space(5))
						wk3 = KikakuF
						len = 0
						For j As Integer = p To KikakuF.Length
							Wk4 = Mid(KikakuF, j, 1)
							If Not Wk4 = " " AndAlso Not Wk4 = "　" Then
								Exit For
							End If
							len += 1
						Next
						KikakuF = Replace(wk3, Space(len), String.Empty).Insert(p - 1, Space(2))
					End If
					If KikakuF.Length > 100 Then KikakuF = Left(KikakuF, 100)

					'数量(当初　計算～)
					SuryouF = _npo.GetCellString(row + i, columnindex.Quantity, True, False)
					' On sheets with the title in row 3, the quantity can be split across two
					' cells when a column separates Quantity from Unit. For example, "12" and ".5"
					' are joined to "12.5".
					If _TitleRow = 3 And columnindex.Unit - columnindex.Quantity = 2 AndAlso IsNumeric(_npo.GetCellString(row + i, columnindex.Quantity + 1, True, False)) Then
						SuryouF = SuryouF & _npo.GetCellString(row + i, columnindex.Quantity + 1, True, False)
					End If
					If IsNumeric(SuryouF) Then
						KoujiDetail.Suryo = SuryouF
					Else
						KoujiDetail.Suryo = 0.0
					End If


					KoujiDetail.TaniName = UnitF

					' A missing unit defaults to "式".
					If KoujiDetail.TaniName = "" Then
						KoujiDetail.TaniName = "式"
					End If

					'単価
					Wk = _npo.GetCellString(row + i, columnindex.UnitPrice, True, False)
					' An empty or non-numeric unit price is stored as 0.
					If Wk.Equals(String.Empty) Or IsNumeric(Wk) = False Then
						KoujiDetail.Tanka = 0.0
					Else
						KoujiDetail.Tanka = Wk
					End If

					'規格は上にあったりする
					If TekiyoF.Equals(String.Empty) Then
						' The upper text line becomes Kikaku and the lower one Tekiyo. With no
						' upper line, the lower line alone is Kikaku.
						KoujiDetail.Kikaku = KikakuF
						KoujiDetail.Tekiyo = String.Empty
					Else
						KoujiDetail.Kikaku = TekiyoF
						KoujiDetail.Tekiyo = KikakuF
					End If

					' ItemPriceF is still empty here on every path that reaches this point, so the
					' value is always read from the final row.
					If ItemPriceF.Equals(String.Empty) Then
						ItemPriceF = _npo.GetCellString(row + i, columnindex.ItemPrice, True, False)
					End If

					'単価表番号
					If ItemPriceF.Equals(String.Empty) Then
						ItemPriceF = ""
					Else
						' A "施" reference becomes a "第…施工単価表" name with all spaces removed; for
						' example, "施 12" becomes "第12施工単価表".
						If ItemPriceF.Substring(0, 1).Equals("施") Then
							ItemPriceF = Replace(ItemPriceF, "施", "第")
							ItemPriceF = Replace(ItemPriceF, "　", "")
							ItemPriceF = Replace(ItemPriceF, Space(1), "") & "施工単価表"
						ElseIf ItemPriceF.Substring(0, 1).Equals("単") Then
							ItemPriceF = Replace(ItemPriceF, "単", "第")
							ItemPriceF = Replace(ItemPriceF, "　", "")
							ItemPriceF = Replace(ItemPriceF, Space(1), "") & "単価表"
						ElseIf MatchingValues(ItemPriceF.Substring(0, 1), {"Ａ", "Ｂ", "Ｃ"}) Then
							' For the full-width letters passed to MatchingValues, every
							' occurrence of the letter becomes "第". The half-width letter and
							' "代価表" are then appended, with Bikou1 in parentheses; for example, "Ａ
							' 3" becomes "第3A代価表(…)".
							Dim Letter = ItemPriceF.Substring(0, 1)
							ItemPriceF = Replace(ItemPriceF, Letter, "第")
							ItemPriceF = Replace(ItemPriceF, "　", "")
							ItemPriceF = Replace(ItemPriceF, Space(1), "")
							ItemPriceF = ItemPriceF & StrConv(Letter, VbStrConv.Narrow) & "代価表(" & BikoU1 & ")"
						End If
					End If


					KoujiDetail.Bikou1 = BikoU1
					KoujiDetail.Bikou2 = ItemPriceF

					' Leaves the caller's row on the last sheet row read for this item.
					row += i

				End If
			Catch ex As Exception
				' Unlike the header reader, a failure here makes the function return False.
				Logger.WriteError(ex)
				ret = False
			End Try
			Return ret
		End Function

	End Class
End Namespace
