' Fills the shared Hent entity with basic estimate details read from the worksheet held in _npo,
' where each row pairs a label cell with a value cell. GetBasicInformationPartten2 scans one label
' layout and also writes region codes and names into three caller-supplied arrays.
' GetBasicInformationPartten3 reads a second layout, then moves _npo to the next worksheet and, if
' that sheet carries the expected title, reads a second block of labels from it.
' SetRegionCorrection turns the first element of three such arrays into a three-digit TikuHosei
' code, chosen by _estimateDivision and _typeNumber. Each method logs and swallows its exceptions,
' so fields set before a failure keep their new values.
Option Explicit On

Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.Common.Entities
Imports Robin.PDFImporter.Entities
Namespace Utility
Partial Public Class PrefectureEngniaringWorksReader
    Implements IDisposable

    ''' <summary>
    ''' Walks every row from 8 to the last row and dispatches on the label in column 1, so labels
    ''' may come in any order and a repeated label overwrites the earlier value. The three arrays
    ''' are written at indexes 0 and 1, so callers must pass arrays of at least two elements. The
    ''' image-up row reads chikuHosei3(0), so its result depends on whether the 地域補正区分 row came
    ''' earlier in the sheet.
    ''' </summary>
    Private Sub GetBasicInformationPartten2(ByRef chikuHosei1 As String(), ByRef chikuHosei2 As String(), ByRef chikuHosei3 As String())
        Try
            Dim text As String = String.Empty
            Dim position As Integer = 0

            ' Holds the inclusive first and last row. If LastRowNum is below 8, the loop does not
            ' run and Hent is left untouched.
            Dim iCRange As Integer() = {8, _npo.LastRowNum}
            Dim dataCodeEntity As New CodeDataEntity
            Dim importCommon As New PdfImportCommon

            For row As Integer = iCRange(0) To iCRange(1)
                Dim strCheck As String = _npo.GetCellString(row, 1, False, True)

                Select Case strCheck
                    Case "単価適用地区"
                        text = _npo.GetCellString(row, 2, False, True)
                        text = importCommon.DeleteUnnecessaryCharacter(text, PdfImportCommon.DeleteCharacterPattern.One)

                        ' A value whose first two characters are numeric is split into a code and
                        ' a name. For "12ABC", TikuCode becomes "00012" and TikuName becomes
                        ' "ABC". Any other value becomes the whole name with an empty code.
                        If IsNumeric(CommonFunctions.Substring(text, 0, 2)) Then
                            Hent.TikuCode = "000" & CommonFunctions.Substring(text, 0, 2)
                            Hent.TikuName = CommonFunctions.Substring(text, 2)
                        Else
                            Hent.TikuCode = String.Empty
                            Hent.TikuName = text
                        End If
                    Case "単価適用日"
                        text = _npo.GetCellString(row, 2, False, True)
                        ' InStr is 1-based, so Substring(0, position) keeps the text up to and
                        ' including the first 日. With no 日 the result is empty and the date
                        ' steps below throw.
                        If _ChangeFlg = 1 Then
                            position = InStr(text, "日")
                            text = text.Substring(0, position)
                        End If
                        ' Dropping the first character must leave a two-character era name
                        ' followed by the year. For example, a value with one leading character
                        ' before 令和5年4月1日 becomes 令和5年4月1日, and the steps below pad it to
                        ' 令和05年04月01日.
                        text = StrConv(text, VbStrConv.Narrow).Substring(1)


                        ' A one-digit year puts 年 at index 3, so a 0 is inserted at index 2. A
                        ' first year written as 元 is replaced by "01" instead. Both sides of And
                        ' are evaluated, so the text needs at least four characters.
                        If ((text.Substring(3, 1)).Equals("年")) And (Not (text.Substring(2, 1)).Equals("元")) Then
                            text = text.Substring(0, 2) & "0" & text.Substring(2)
                        Else
                            If (text.Substring(2, 1)).Equals("元") Then
                                text = text.Replace("元", "01")
                            End If
                        End If

                        ' Once the year has two digits, a one-digit month puts 月 at index 6, so a
                        ' 0 goes in at index 5. In the example, 令和05年4月1日 becomes 令和05年04月1日.
                        If ((text.Substring(6, 1)).Equals("月")) Then
                            text = text.Substring(0, 5) & "0" & text.Substring(5)
                        End If

                        ' A one-digit day puts 日 at index 9. The rebuilt string keeps only the
                        ' padded day and 日, so anything after the day is dropped. In the example,
                        ' the text becomes 令和05年04月01日.
                        If ((text.Substring(9, 1)).Equals("日")) Then
                            text = text.Substring(0, 8) & "0" & text.Substring(8, 1) + "日"
                        End If
                        GetEffectiveDate(text, Hent.TanTekYmd, Hent.TanTekYmd2, Hent.ProductivityYears, Hent.CostsYears, Hent.MachineYears)
                    Case "前払率（％）"
                        text = _npo.GetCellString(row, 2, False, True)
                        ' Any mention of 前払金保証対象外 fixes the rate at 40, even if a percentage also
                        ' appears in the text.
                        If InStr(text, "前払金保証対象外") > 0 Then
                            Hent.Maebarai = 40
                        Else
                            If _ChangeFlg = 1 Then
                                ' This keeps the text through the first ％, so "４０％" narrows to
                                ' "40%" and parses as 40. With no ％, position is 0, the text is
                                ' empty and Maebarai becomes 0.
                                position = InStr(text, "％")
                                text = text.Substring(0, position)
                            Else
                                position = InStr(text, "％")
                                text = text.Substring(0, position)
                            End If
                            If Not (text.Equals(String.Empty)) Then
                                ' Integer.Parse throws if the text before ％ is not a plain number.
                                ' The Catch then ends the whole row scan, so later labels are not
                                ' read.
                                Hent.Maebarai = Integer.Parse(StrConv(text, VbStrConv.Narrow).Replace("%", String.Empty))
                            Else
                                Hent.Maebarai = 0
                            End If
                        End If
                    Case "工種"
                        text = _npo.GetCellString(row, 2, False, True)
                        ' The first two characters are dropped before cleaning. The rest is mapped
                        ' to a construction-kind code by GetKindOfConstructionCode.
                        text = importCommon.DeleteUnnecessaryCharacter(CommonFunctions.Substring(text, 2), PdfImportCommon.DeleteCharacterPattern.One)
                        Hent.Kousyu = GetKindOfConstructionCode(text)
                    Case "一般交通等影響"
                        ' Index 0 takes the second character of the column-2 cell, narrowed to a
                        ' half-width digit. SetRegionCorrection later uses this single-character
                        ' code.
                        chikuHosei1(0) = StrConv(CommonFunctions.Substring(_npo.GetCellString(row, 2, True, False), 1, 1), VbStrConv.Narrow)
                        text = Replace((_npo.GetCellString(row, 3, False, False)), "　", String.Empty)
                        position = InStr(text, " ")
                        ' InStr is 1-based, so a length of position - 2 from index 2 ends just
                        ' before the first half-width space. Full-width spaces were removed first,
                        ' so they cannot end the value.
                        chikuHosei1(1) = StrConv(CommonFunctions.Substring(text, 2, position - 2), VbStrConv.Narrow)
                    Case "地域補正区分"
                        ' The arrays do not follow the row order: this label fills chikuHosei3,
                        ' while 施工地域 fills chikuHosei2.
                        chikuHosei3(0) = StrConv(CommonFunctions.Substring(_npo.GetCellString(row, 2, True, False), 1, 1), VbStrConv.Narrow)
                        text = Replace((_npo.GetCellString(row, 3, False, False)), "　", String.Empty)
                        position = InStr(text, " ")
                        chikuHosei3(1) = StrConv(CommonFunctions.Substring(text, 2, position - 2), VbStrConv.Narrow)
                    Case "施工地域"
                        chikuHosei2(0) = StrConv(CommonFunctions.Substring(_npo.GetCellString(row, 2, True, False), 1, 1), VbStrConv.Narrow)
                        text = Replace((_npo.GetCellString(row, 3, False, False)), "　", String.Empty)
                        position = InStr(text, " ")
                        chikuHosei2(1) = StrConv(CommonFunctions.Substring(text, 2, position - 2), VbStrConv.Narrow)
                    Case "現場環境改善費", "現場環境改善・ｲﾒｰｼﾞｱｯﾌﾟ", "イメージアップ", "現場環境改善ｲﾒｰｼﾞｱｯﾌﾟ"
                        text = Replace((_npo.GetCellString(row, 2, False, False)), "　", String.Empty)
                        ' The same cut, except that a cell with no half-width space keeps the rest
                        ' of its text.
                        position = InStr(text & " ", " ")
                        text = CommonFunctions.Substring(text, 2, position - 2)
                        ' The tests run in order. 計上あり comes first, then the explicit 市街地 and
                        ' 市街地以外 variants, and last any text starting with 計上有り. The first and last
                        ' cases decide by chikuHosei3(0): "1" gives ImageUp "1" and anything else
                        ' gives "2". Text matching none of these gives "0".
                        If text.Contains("計上あり") Then
                            If chikuHosei3(0) = "1" Then
                                Hent.ImageUp = "1"
                            Else
                                Hent.ImageUp = "2"
                            End If
                        ElseIf text.Contains("計上有り（市街地）") Then
                            Hent.ImageUp = "2"
                        ElseIf text.Contains("計上有り（市街地以外）") Then
                            Hent.ImageUp = "1"
                        ElseIf CommonFunctions.Substring(text, 0, 4).Equals("計上有り") Then
                            If chikuHosei3(0) = "1" Then
                                Hent.ImageUp = "1"
                            Else
                                Hent.ImageUp = "2"
                            End If
                        Else
                            Hent.ImageUp = "0"
                        End If
                    Case "消費税税率"
                        ' Nothing update
                    Case "契約保証"
                        text = _npo.GetCellString(row, 2, True, False)
                        ' The first two characters are narrowed and parsed. A value of 3 is stored
                        ' as 9, any other positive value is stored as is, and zero or a negative
                        ' value becomes 1. Text that does not parse leaves Hosyou unchanged.
                        text = StrConv(CommonFunctions.Substring(text, 0, 2), VbStrConv.Narrow)

                        Dim inumber As Integer = 0
                        If Integer.TryParse(text, inumber) Then
                            If inumber > 0 Then
                                If inumber = 3 Then
                                    inumber = 9
                                End If
                                Hent.Hosyou = inumber
                            Else
                                Hent.Hosyou = 1
                            End If
                        End If
                    Case "港漁海上輸送補正"
                        text = _npo.GetCellString(row, 2, True, False)
                        ' The second character decides the flag: a digit above 1 gives "1", while
                        ' 0 or 1 gives "0". A non-digit leaves KaijyoHosei as it was.
                        text = StrConv(CommonFunctions.Substring(text, 1, 1), VbStrConv.Narrow)
                        Dim inumber As Integer = 0
                        If Integer.TryParse(text, inumber) Then
                            If inumber > 1 Then
                                Hent.KaijyoHosei = "1"
                            Else
                                Hent.KaijyoHosei = "0"
                            End If
                        End If
                    Case "週休２日補正"
                        text = _npo.GetCellString(row, 2, False, True)
                        text = StrConv(CommonFunctions.Substring(text, 1, 1), VbStrConv.Narrow)
                        Dim inumber As Integer = 0
                        If Integer.TryParse(text, inumber) Then
                            ' The digits 1 to 7 map to flag codes out of sequence; for example, 2
                            ' gives "3", 4 gives "1" and 7 gives "4". The digits 0, 8 and 9 leave
                            ' ShukyuFlag unchanged, but ShukyuFlag2 is still copied from it.
                            Select Case text
                                Case 1
                                    Hent.ShukyuFlag = "0"
                                Case 2
                                    Hent.ShukyuFlag = "3"
                                Case 3
                                    Hent.ShukyuFlag = "2"
                                Case 4
                                    Hent.ShukyuFlag = "1"
                                Case 5
                                    Hent.ShukyuFlag = "6"
                                Case 6
                                    Hent.ShukyuFlag = "5"
                                Case 7
                                    Hent.ShukyuFlag = "4"
                            End Select
                            Hent.ShukyuFlag2 = Hent.ShukyuFlag
                        End If
                    Case "ＩＣＴ３次元管理"
                        text = _npo.GetCellString(row, 2, False, True)
                        text = StrConv(CommonFunctions.Substring(text, 1, 1), VbStrConv.Narrow)

                        Dim inumber As Integer = 0
                        If Integer.TryParse(text, inumber) Then
                            ' Only 1 and 2 are mapped. IctFlagChange always copies IctFlagFirst,
                            ' including a value left over from before.
                            Select Case text
                                Case 1
                                    Hent.IctFlagFirst = "0"
                                Case 2
                                    Hent.IctFlagFirst = "1"
                            End Select

                            Hent.IctFlagChange = Hent.IctFlagFirst
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Any exception in one row ends the scan. Rows before it keep their effects, and rows
            ' after it are never read.
            Logger.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 和歌山県 	契約書 include 経費計算条件表
    ''' </summary>
    ''' <param name="chikuHosei3"></param>
    ''' <remarks></remarks>
    Private Sub GetBasicInformationPartten3(ByRef chikuHosei3 As String())
        ' The first pass stops at the 単価 row. After handling that row it moves _npo to the next
        ' worksheet, so a 単価適用日 row placed after 単価 is never read. If no 単価 row exists, the
        ' worksheet does not change.
        Try
            Dim text As String = String.Empty

            ' Rows start at 4 here. Labels are read from column 2 and values from column 3.
            Dim iCRange As Integer() = {4, _npo.LastRowNum}
            Dim dataCodeEntity As New CodeDataEntity
            Dim importCommon As New PdfImportCommon

            For row As Integer = iCRange(0) To iCRange(1)
                Dim strCheck As String = _npo.GetCellString(row, 2, False, True)
                Select Case strCheck
                    Case "単価適用日"
                        text = _npo.GetCellString(row, 3, False, True)
                        ' This is the same zero-padding of year, month and day as in
                        ' GetBasicInformationPartten2, but without the cut after the first 日.
                        text = StrConv(text, VbStrConv.Narrow).Substring(1)

                        If ((text.Substring(3, 1)).Equals("年")) And (Not (text.Substring(2, 1)).Equals("元")) Then
                            text = text.Substring(0, 2) & "0" & text.Substring(2)
                        Else
                            If (text.Substring(2, 1)).Equals("元") Then
                                text = text.Replace("元", "01")
                            End If
                        End If

                        If ((text.Substring(6, 1)).Equals("月")) Then
                            text = text.Substring(0, 5) & "0" & text.Substring(5)
                        End If

                        If ((text.Substring(9, 1)).Equals("日")) Then
                            text = text.Substring(0, 8) & "0" & text.Substring(8, 1) + "日"
                        End If

                        GetEffectiveDate(text, Hent.TanTekYmd, Hent.TanTekYmd2, Hent.ProductivityYears, Hent.CostsYears, Hent.MachineYears)
                    Case "単価"
                        text = _npo.GetCellString(row, 3, False, True)
                        text = importCommon.DeleteUnnecessaryCharacter(text, PdfImportCommon.DeleteCharacterPattern.One)
                        ' The code is taken from the two characters starting at index 1, and no
                        ' "000" prefix is added.
                        If IsNumeric(CommonFunctions.Substring(text, 1, 2)) Then
                            Hent.TikuCode = CommonFunctions.Substring(text, 1, 2)
                            Hent.TikuName = CommonFunctions.Substring(text, 2)
                        Else
                            Hent.TikuCode = String.Empty
                            Hent.TikuName = text
                        End If
                        ' iCRange was computed from the first sheet's LastRowNum, and the second
                        ' pass reuses it on the new sheet.
                        _npo.SetWorksheet(_npo.WorksheetIndex + 1)

                        Exit For
                End Select
            Next

            ' The second pass runs only when cell (2, 3) of the current sheet holds the title
            ' 経費計算条件表. That sheet is the next one whenever a 単価 row was found.
            If (_npo.GetCellString(2, 3, False, True).Equals("経費計算条件表")) Then
                For row As Integer = iCRange(0) To iCRange(1)
                    Dim strCheck As String = _npo.GetCellString(row, 2, False, True)
                    Select Case strCheck
                        Case "工種区分"
                            text = _npo.GetCellString(row, 3, False, True)
                            text = importCommon.DeleteUnnecessaryCharacter(CommonFunctions.Substring(text, 2), PdfImportCommon.DeleteCharacterPattern.One)
                            Hent.Kousyu = GetKindOfConstructionCode(text)
                        Case "施工地域・工事場所"
                            Dim inumber As Integer = 0
                            text = _npo.GetCellString(row, 3, True, False)
                            ' If the second character parses as an integer, index 1 gets the
                            ' narrowed text from index 2 of the same cell, read with the other
                            ' flags. Otherwise index 0 takes the whole narrowed cell. The image-up
                            ' row reads index 0, so it depends on this row coming first.
                            chikuHosei3(0) = StrConv(CommonFunctions.Substring(text, 1, 1), VbStrConv.Narrow)

                            If Integer.TryParse(chikuHosei3(0), inumber) Then
                                text = _npo.GetCellString(row, 3, False, True)
                                chikuHosei3(1) = StrConv(CommonFunctions.Substring(text, 2), VbStrConv.Narrow)
                            Else
                                chikuHosei3(0) = StrConv(text, VbStrConv.Narrow)
                            End If
                        Case "現場環境改善経費の補正", "イメージアップ経費の補正"
                            text = _npo.GetCellString(row, 3, False, False)
                            If text.Contains("計上あり") Then
                                If chikuHosei3(0) = "1" Then
                                    Hent.ImageUp = "1"
                                Else
                                    Hent.ImageUp = "2"
                                End If
                            Else
                                Hent.ImageUp = "0"
                            End If
                        Case "前払金支出割合区分"
                            text = _npo.GetCellString(row, 3, False, True)
                            ' The value is widened so the comparisons below can use full-width
                            ' text. An exact 補正無し gives 40. Otherwise the first character decides:
                            ' ３ gives 40, ２ gives 30, １ gives 20, ５ gives 10, and anything else
                            ' gives 0.
                            text = StrConv(text, VbStrConv.Wide)
                            If (text.Equals("補正無し")) Then
                                Hent.Maebarai = 40
                            Else
                                Select Case CommonFunctions.Substring(text, 0, 1)
                                    Case "３"
                                        Hent.Maebarai = 40
                                    Case "２"
                                        Hent.Maebarai = 30
                                    Case "１"
                                        Hent.Maebarai = 20
                                    Case "５"
                                        Hent.Maebarai = 10
                                    Case Else
                                        Hent.Maebarai = 0
                                End Select
                            End If
                        Case "契約保証費の別途計上"
                            text = _npo.GetCellString(row, 3, False, True)
                            text = StrConv(text, VbStrConv.Wide)

                            ' Hosyou defaults to 9 and becomes 1 only when the text ends in 要す.
                            ' This row ends the second pass, so any labels below it are ignored.
                            Hent.Hosyou = 9
                            If text.Length >= 2 AndAlso text.Substring(text.Length - 2).Equals("要す") Then
                                Hent.Hosyou = 1
                            End If
                            Exit For
                    End Select
                Next
            End If
        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' 　  地域補正区分だけを検査する
    ''' </summary>
    Private Sub SetRegionCorrection(regionCorrection1 As String(), regionCorrection2 As String(),
                                    regionCorrection3 As String())

        ' Only estimate divisions "1" and "4" set TikuHosei. Any other division or type number, or
        ' a code that no case matches, leaves the existing value in place. Each array needs an
        ' element 0, or the resulting exception is logged and nothing is set.
        Try
            Select Case _estimateDivision
                Case "1"
                    Select Case _typeNumber      '内訳書の区分
                        Case "1"

                            ' In division 1, type 1, the digits 1 to 8 map to "003" through "010",
                            ' and 9 maps to "012". A 0 matches no case here.
                            Select Case regionCorrection2(0)      '一般交通等影響
                                Case "1"
                                    Hent.TikuHosei = "003"
                                Case "2"
                                    Hent.TikuHosei = "004"
                                Case "3"
                                    Hent.TikuHosei = "005"
                                Case "4"
                                    Hent.TikuHosei = "006"
                                Case "5"
                                    Hent.TikuHosei = "007"
                                Case "6"
                                    Hent.TikuHosei = "008"
                                Case "7"
                                    Hent.TikuHosei = "009"
                                Case "8"
                                    Hent.TikuHosei = "010"
                                Case "9"
                                    Hent.TikuHosei = "012"

                            End Select
                        ' In type 5, "0" gives "001" and "1" gives "002". Any other value defers
                        ' to regionCorrection1(0), where 1 or 2 gives "003" and everything else
                        ' gives "004". For example, "2" and "4" give "004".
                        Case "5"
                            Select Case regionCorrection2(0)      '地域補正区分
                                Case "0"
                                    Hent.TikuHosei = "001"
                                Case "1"
                                    Hent.TikuHosei = "002"
                                Case Else
                                    Select Case regionCorrection1(0)      '施工地域名
                                        Case "1", "2"
                                            Hent.TikuHosei = "003"
                                        Case Else             '「3」、「4」、「5」
                                            Hent.TikuHosei = "004"
                                    End Select
                            End Select
                    End Select
                Case "4"
                    ' In division 4, "1" gives "009" and "2" gives "010". For "3",
                    ' regionCorrection1(0) decides: "1" gives "007", "2" gives "008", and anything
                    ' else, including empty, gives "012".
                    Select Case regionCorrection2(0)      '港漁海上輸送補正
                        Case "1"
                            Hent.TikuHosei = "009"
                        Case "2"
                            Hent.TikuHosei = "010"
                        Case "3"
                            Select Case regionCorrection1(0)       '一般交通等影響
                                Case "1"
                                    Hent.TikuHosei = "007"
                                Case "2"
                                    Hent.TikuHosei = "008"
                                Case Else
                                    Hent.TikuHosei = "012"
                            End Select
                    End Select
            End Select
        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
    End Sub
End Class
End Namespace
