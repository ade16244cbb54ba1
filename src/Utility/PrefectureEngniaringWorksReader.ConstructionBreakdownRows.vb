' Turns fixed-position worksheet cells read through _npo into construction breakdown header
' entities in _constHeader and detail entities in _constDetail. Four cell layouts are handled,
' chosen by columnindex.ConstructionType. GetConstructionHeader fills one header from the top rows
' of the sheet and stores its derived 施工…号 number in _uchiwakeNumber. For the Nomal and Shutyu
' layouts it also asks GetQuantity for a quantity and unit from the first total row; that search
' can move the active worksheet, so the header sets the sheet back afterwards.
' GetConstructionDetail stamps each detail with _uchiwakeNumber, so it must run after the header
' of the same block, and GetConstHeadersabunn rebuilds only the number and the SQ flag so a sheet
' can be matched against a previous number without adding anything.
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports PDFAnalyze
Imports Robin.PDFImporter.Entities

Namespace Utility
Partial Public Class PrefectureEngniaringWorksReader
    Implements IDisposable


    ''' <summary>
    ''' Builds one header entity from the fixed header cells of the active sheet and returns True
    ''' unless a cell read or conversion throws; packflg reports whether the local code starts with
    ''' "SQ".
    ''' </summary>
    Private Function GetConstructionHeader(ByVal sheet As Integer, ByVal row As Integer, ByVal columnindex As ConstructinColumnIndex, ByRef packflg As Boolean) As Boolean

        Dim result As Boolean = True
        Dim sechEntity As KoujiSekoUchiwakeEntity
        Dim wnumber As String = String.Empty
        Dim tekiyo As String = String.Empty
        Dim tani As String = String.Empty
        Dim skikaku As String = String.Empty
        Dim suryo As String = String.Empty
        ' Holds the specification text split into fields; ten slots allow at most nine field
        ' breaks, and a tenth break indexes past the end, which lands in the Catch below.
        Dim buffers() As String = {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty}
        Dim bufferscount As Integer = 0
        Dim spflag As Boolean = False
        Dim skikakuspc As Integer = 0
        ' Cleared first so that a failed read still leaves the caller with False.
        packflg = False

        Try

            sechEntity = New KoujiSekoUchiwakeEntity
            sechEntity.KoujiNumber = Hent.KoujiNumber
            sechEntity.WorkKubun = Hent.WorkKubun
            sechEntity.TypeNumber = Hent.TypeNumber
            sechEntity.KoujiNumber = Hent.KoujiNumber

            ' The entity is added before any cell is read. A failure part way through takes it out
            ' of the list again and returns False.
            _constHeader.Add(sechEntity)

            Select Case columnindex.ConstructionType
                Case ConstructinColumnIndex.WorkTypeKbn.Nomal
                    ' The number is taken from the text that starts eight characters before the
                    ' end: its first six characters with hyphens removed. If those eight
                    ' characters were "01-234XY", the result would be "施工01234号".
                    wnumber = _npo.GetCellString(3, 6, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sechEntity.UchiwakeNumber = wnumber
                    ' Kept in the shared field because GetConstructionDetail copies it into every
                    ' detail read after this header.
                    _uchiwakeNumber = wnumber

                    wnumber = _npo.GetCellString(3, 1, True, False)
                    sechEntity.Meisyo = wnumber
                    wnumber = _npo.GetCellString(3, 3, True, False)   'row4
                    sechEntity.LocalCode = wnumber
                    If CommonFunctions.Substring(sechEntity.LocalCode, 0, 2).Equals("SQ") Then
                        packflg = True
                    End If


                    ' The Nomal layout keeps its specification, summary and quantity on row index
                    ' 4; the Shutyu layout uses the same columns one row lower.
                    skikaku = _npo.GetCellString(4, 1, True, False)
                    tekiyo = _npo.GetCellString(4, 5, True, False)    'row5
                    suryo = _npo.GetCellString(4, 7, True, False)
                    ' "当り" is stripped only from a non-empty quantity cell, so an empty cell stays
                    ' empty and still selects the split-field paths below.
                    If Not suryo.Equals(String.Empty) Then
                        suryo = Replace(_npo.GetCellString(4, 7, True, False), "当り", "")
                    End If
                    ' When column 5 has text but the quantity cell is empty, column 5 is treated
                    ' as more of the specification. Both raw cells are joined and full-width
                    ' spaces become half-width so the split below sees them. Clearing tekiyo then
                    ' sends the code down the split-field path.
                    If Not tekiyo.Equals(String.Empty) And suryo.Equals(String.Empty) Then
                        skikaku = Replace(Trim(_npo.GetCellString(4, 1, False, False) + _npo.GetCellString(4, 5, False, False)), "　", " ")
                        tekiyo = String.Empty
                    End If


                    ' A single space is dropped and the text on both sides joins one field, while
                    ' a run of two or more spaces starts the next field. For "A B  C   D", buffers
                    ' gets "AB", "C", "D" and bufferscount ends at 2.
                    For j As Integer = 0 To skikaku.Length - 1
                        If skikaku.Substring(j, 1) = " " Then
                            skikakuspc += 1
                            If spflag And skikakuspc = 2 Then
                                bufferscount += 1
                            End If
                            spflag = True
                        Else
                            buffers(bufferscount) += skikaku.Substring(j, 1)
                            spflag = False
                            skikakuspc = 0
                        End If
                    Next

                    ' Without a separate summary, field 0 is the specification. If the quantity
                    ' also has to come from the fields, the last three are kept back as quantity
                    ' and unit, and only the fields between are joined as the summary. For "K  T
                    ' 10  m3  当り", bufferscount is 4, Tekiyo is "T", quantity is "10" and unit is
                    ' "m3".
                    If tekiyo.Equals(String.Empty) Then
                        sechEntity.Kikaku = buffers(0)
                        If suryo.Equals(String.Empty) Then
                            For i As Integer = 1 To bufferscount - 3
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        Else
                            For i As Integer = 1 To bufferscount
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        End If
                    Else
                        sechEntity.Kikaku = skikaku
                        sechEntity.Tekiyo = tekiyo
                    End If

                    ' The quantity comes from the split fields when there are at least four of
                    ' them; otherwise the whole sheet is searched for a 単位当り計 row.
                    If suryo.Equals(String.Empty) Then
                        If bufferscount > 2 Then
                            suryo = buffers(bufferscount - 2)
                            tani = Replace(buffers(bufferscount - 1) + buffers(bufferscount), "当り", "")
                        Else
                            ' Every matching row overwrites the previous one, so the last match on
                            ' the sheet wins, and no unit is taken from it.
                            For i As Integer = 1 To _npo.LastRowNum
                                If InStr(_npo.GetCellString(i, 2, True, False), "単位当り計") > 0 Then
                                    suryo = _npo.GetCellString(i, 3, True, False)
                                    tani = String.Empty
                                End If
                            Next
                        End If
                        ' "＊" stands in for a missing unit so TaniName is never left empty on this
                        ' path.
                        If tani.Equals(String.Empty) Then tani = "＊"
                        ' A quantity that is not numeric becomes 1, and the unit text is kept.
                        If IsNumeric(suryo) Then
                            sechEntity.Suryo = CDbl(suryo)
                            sechEntity.TaniName = tani
                        Else
                            sechEntity.Suryo = 1
                            sechEntity.TaniName = tani
                        End If

                    Else
                        ' A purely numeric quantity cell carries no unit, so the placeholder is
                        ' used.
                        If IsNumeric(suryo) Then
                            sechEntity.Suryo = CDbl(suryo)
                            sechEntity.TaniName = "＊"
                        Else
                            ' The cell is read as "quantity unit" split at the first space. InStr
                            ' is 1-based, so spos - 1 is the zero-based position of the space. For
                            ' "10 m3", spos is 3, giving "10" and " m3", which is trimmed to "m3".
                            ' Text without a space is all quantity part, e.g. "m3" gives 1 and "m3".
                            Dim spos As Integer = InStr(suryo, " ")
                            If spos = 0 Then spos = suryo.Length + 1
                            Dim strnum As String = suryo.Substring(0, spos - 1)
                            tani = suryo.Substring(spos - 1, suryo.Length - spos + 1)
                            If tani.Equals(String.Empty) Then tani = "＊"
                            If IsNumeric(strnum) Then
                                sechEntity.Suryo = CDbl(strnum)
                                sechEntity.TaniName = Trim(tani)
                            Else
                                sechEntity.Suryo = 1
                                sechEntity.TaniName = Trim(strnum)
                            End If

                        End If
                    End If

                    ' A numeric total row found by GetQuantity overrides whatever quantity and
                    ' unit were worked out above; when none is found, the earlier values stay.
                    If GetQuantity(sheet, columnindex, suryo, tani) Then
                        sechEntity.Suryo = CDbl(suryo)
                        sechEntity.TaniName = Trim(tani)
                    End If

                    ' GetQuantity may have moved to later sheets, so the sheet this header came
                    ' from is made active again before the caller reads its detail rows.
                    _npo.SetWorksheet(sheet)
                ' The Gensyu layout reads the number from column 5 instead of 6, keeps quantity
                ' and unit in their own cells, and is not passed to GetQuantity.
                Case ConstructinColumnIndex.WorkTypeKbn.NomalGensyu
                    wnumber = _npo.GetCellString(3, 5, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sechEntity.UchiwakeNumber = wnumber
                    _uchiwakeNumber = wnumber

                    wnumber = _npo.GetCellString(3, 1, True, False)
                    sechEntity.Meisyo = wnumber   'row4
                    wnumber = _npo.GetCellString(3, 3, True, False)
                    sechEntity.LocalCode = wnumber
                    If CommonFunctions.Substring(sechEntity.LocalCode, 0, 2).Equals("SQ") Then
                        packflg = True
                    End If

                    ' The split rule is the same as for the Nomal layout, but here the summary
                    ' cell is never merged into the specification first.
                    skikaku = _npo.GetCellString(4, 1, True, False)   'row5
                    For j As Integer = 0 To skikaku.Length - 1
                        If skikaku.Substring(j, 1) = " " Then
                            skikakuspc += 1
                            If spflag And skikakuspc = 2 Then
                                bufferscount += 1
                            End If
                            spflag = True
                        Else
                            buffers(bufferscount) += skikaku.Substring(j, 1)
                            spflag = False
                            skikakuspc = 0
                        End If
                    Next

                    ' Quantity and unit come from columns 6 and 7 of the same row, so the split
                    ' fields are not used for them.
                    tekiyo = _npo.GetCellString(4, 5, True, False)
                    suryo = _npo.GetCellString(4, 6, True, False)
                    tani = Replace(_npo.GetCellString(4, 7, True, False), "当り", "")

                    If tekiyo.Equals(String.Empty) Then
                        sechEntity.Kikaku = buffers(0)
                        If suryo.Equals(String.Empty) Then
                            ' Only two trailing fields are held back here instead of three, since
                            ' quantity and unit already have their own cells.
                            For i As Integer = 1 To bufferscount - 2
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        Else
                            For i As Integer = 1 To bufferscount
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        End If
                    Else
                        sechEntity.Kikaku = skikaku
                        sechEntity.Tekiyo = tekiyo
                    End If

                    ' A non-numeric quantity becomes 1 and an empty unit becomes "＊", the same
                    ' defaults as the Nomal path.
                    If IsNumeric(suryo) Then
                        sechEntity.Suryo = CDbl(suryo)
                    Else
                        sechEntity.Suryo = 1
                    End If
                    If tani.Equals(String.Empty) Then tani = "＊"
                    sechEntity.TaniName = tani
                ' Follows the Nomal steps one row lower: the number comes from row index 4 and the
                ' specification line from row index 5.
                Case ConstructinColumnIndex.WorkTypeKbn.Shutyu
                    wnumber = _npo.GetCellString(4, 6, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sechEntity.UchiwakeNumber = wnumber
                    _uchiwakeNumber = wnumber
                    wnumber = _npo.GetCellString(4, 1, True, False)  'row5
                    sechEntity.Meisyo = wnumber
                    wnumber = _npo.GetCellString(4, 3, True, False)
                    sechEntity.LocalCode = wnumber
                    If CommonFunctions.Substring(sechEntity.LocalCode, 0, 2).Equals("SQ") Then
                        packflg = True
                    End If
                    skikaku = _npo.GetCellString(5, 1, True, False)     'row6
                    tekiyo = _npo.GetCellString(5, 5, True, False)
                    suryo = _npo.GetCellString(5, 7, True, False)
                    If Not suryo.Equals(String.Empty) Then
                        suryo = Replace(_npo.GetCellString(5, 7, True, False), "当り", "")
                    End If
                    If Not tekiyo.Equals(String.Empty) And suryo.Equals(String.Empty) Then
                        skikaku = Replace(Trim(_npo.GetCellString(5, 1, False, False) + _npo.GetCellString(5, 5, False, False)), "　", " ")
                        tekiyo = String.Empty
                    End If

                    For j As Integer = 0 To skikaku.Length - 1
                        If skikaku.Substring(j, 1) = " " Then
                            skikakuspc += 1
                            If spflag And skikakuspc = 2 Then
                                bufferscount += 1
                            End If
                            spflag = True
                        Else
                            buffers(bufferscount) += skikaku.Substring(j, 1)
                            spflag = False
                            skikakuspc = 0
                        End If
                    Next

                    If tekiyo.Equals(String.Empty) Then
                        sechEntity.Kikaku = buffers(0)
                        If suryo.Equals(String.Empty) Then
                            For i As Integer = 1 To bufferscount - 3
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        Else
                            For i As Integer = 1 To bufferscount
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        End If
                    Else
                        sechEntity.Kikaku = skikaku
                        sechEntity.Tekiyo = tekiyo
                    End If

                    If suryo.Equals(String.Empty) Then
                        If bufferscount > 2 Then
                            suryo = buffers(bufferscount - 2)
                            tani = Replace(buffers(bufferscount - 1) + buffers(bufferscount), "当り", "")
                        Else
                            For i As Integer = 1 To _npo.LastRowNum
                                If InStr(_npo.GetCellString(i, 2, True, False), "単位当り計") > 0 Then
                                    suryo = _npo.GetCellString(i, 3, True, False)
                                    tani = String.Empty
                                End If
                            Next
                        End If
                        If tani.Equals(String.Empty) Then tani = "＊"

                        If IsNumeric(suryo) Then
                            sechEntity.Suryo = CDbl(suryo)
                            sechEntity.TaniName = tani
                        Else
                            sechEntity.Suryo = 1
                            sechEntity.TaniName = tani
                        End If
                    Else
                        If IsNumeric(suryo) Then
                            sechEntity.Suryo = CDbl(suryo)
                            sechEntity.TaniName = "＊"
                        Else
                            Dim spos As Integer = InStr(suryo, " ")
                            If spos = 0 Then spos = suryo.Length + 1
                            Dim strnum As String = suryo.Substring(0, spos - 1)
                            tani = suryo.Substring(spos - 1, suryo.Length - spos + 1)
                            If tani.Equals(String.Empty) Then tani = "＊"
                            If IsNumeric(strnum) Then
                                sechEntity.Suryo = CDbl(strnum)
                                sechEntity.TaniName = Trim(tani)
                            Else
                                sechEntity.Suryo = 1
                                sechEntity.TaniName = Trim(strnum)
                            End If
                        End If
                    End If

                    If GetQuantity(sheet, columnindex, suryo, tani) Then
                        sechEntity.Suryo = CDbl(suryo)
                        sechEntity.TaniName = Trim(tani)
                    End If

                    _npo.SetWorksheet(sheet)
                ' Follows the NomalGensyu steps one row lower: the number comes from row index 4,
                ' column 5, and the specification, quantity and unit from row index 5.
                Case ConstructinColumnIndex.WorkTypeKbn.ShutyuGensyu
                    wnumber = _npo.GetCellString(4, 5, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sechEntity.UchiwakeNumber = wnumber
                    _uchiwakeNumber = wnumber
                    wnumber = _npo.GetCellString(4, 1, True, False)   'row5
                    sechEntity.Meisyo = wnumber
                    wnumber = _npo.GetCellString(4, 3, True, False)
                    sechEntity.LocalCode = wnumber
                    If CommonFunctions.Substring(sechEntity.LocalCode, 0, 2).Equals("SQ") Then
                        packflg = True
                    End If
                    skikaku = _npo.GetCellString(5, 1, True, False)
                    For j As Integer = 0 To skikaku.Length - 1
                        If skikaku.Substring(j, 1) = " " Then
                            skikakuspc += 1
                            If spflag And skikakuspc = 2 Then
                                bufferscount += 1
                            End If
                            spflag = True
                        Else
                            buffers(bufferscount) += skikaku.Substring(j, 1)
                            spflag = False
                            skikakuspc = 0
                        End If
                    Next

                    tekiyo = _npo.GetCellString(5, 5, True, False)
                    suryo = _npo.GetCellString(5, 6, True, False)
                    tani = Replace(_npo.GetCellString(5, 7, True, False), "当り", "")

                    If tekiyo.Equals(String.Empty) Then
                        sechEntity.Kikaku = buffers(0)
                        If suryo.Equals(String.Empty) Then
                            For i As Integer = 1 To bufferscount - 2
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        Else
                            For i As Integer = 1 To bufferscount
                                sechEntity.Tekiyo = sechEntity.Tekiyo + buffers(i)
                            Next
                        End If
                    Else
                        sechEntity.Kikaku = skikaku
                        sechEntity.Tekiyo = tekiyo
                    End If
                    If IsNumeric(suryo) Then
                        sechEntity.Suryo = CDbl(suryo)
                    Else
                        sechEntity.Suryo = 1
                    End If
                    If tani.Equals(String.Empty) Then tani = "＊"
                    sechEntity.TaniName = tani

            End Select

        Catch ex As Exception
            ' A failed read leaves no partial header in the list, and the caller is told.
            Logger.WriteError(ex)
            _constHeader.Remove(sechEntity)
            result = False
        End Try

        ' A type outside the four cases adds an entity holding only the key fields and still
        ' returns True.
        Return result

    End Function

    ''' <summary>
    ''' Rebuilds only the 施工…号 number and local code from the header cells, using the same layout
    ''' rules as GetConstructionHeader, and returns True when the number equals prsekonbr. Nothing
    ''' is added to any list, so both methods must keep the same cell positions and derivation for
    ''' the comparison to hold.
    ''' </summary>
    Private Function GetConstHeadersabunn(ByVal sheet As Integer, ByVal row As Integer, ByVal columnindex As ConstructinColumnIndex, ByVal prsekonbr As String, ByRef packflg As Boolean) As Boolean

        Dim result As Boolean = False
        Dim wnumber As String = String.Empty
        Dim sekonbr As String = ""
        Dim wpacktext As String = ""
        packflg = False
        Try
            Select Case columnindex.ConstructionType
                Case ConstructinColumnIndex.WorkTypeKbn.Nomal
                    wnumber = _npo.GetCellString(3, 6, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sekonbr = wnumber
                    wnumber = _npo.GetCellString(3, 3, True, False)
                    wpacktext = wnumber

                Case ConstructinColumnIndex.WorkTypeKbn.NomalGensyu
                    wnumber = _npo.GetCellString(3, 5, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sekonbr = wnumber
                    wnumber = _npo.GetCellString(3, 3, True, False)
                    wpacktext = wnumber

                Case ConstructinColumnIndex.WorkTypeKbn.Shutyu
                    wnumber = _npo.GetCellString(4, 6, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sekonbr = wnumber

                    wnumber = _npo.GetCellString(4, 3, True, False)
                    wpacktext = wnumber


                Case ConstructinColumnIndex.WorkTypeKbn.ShutyuGensyu
                    wnumber = _npo.GetCellString(4, 5, True, False)
                    wnumber = CommonFunctions.Substring(wnumber, wnumber.Length - 8)
                    wnumber = CommonFunctions.Substring(wnumber, 0, 6).Replace("-", String.Empty)
                    wnumber = String.Format("施工{0}号", wnumber)
                    sekonbr = wnumber

                    wnumber = _npo.GetCellString(4, 3, True, False)
                    wpacktext = wnumber


            End Select
            ' The comparison is exact and case-sensitive, so prsekonbr must be in the same "施工…号"
            ' form that this method builds.
            If sekonbr.Equals(prsekonbr) Then
                result = True
            End If
            ' packflg follows the same "SQ" prefix rule as the header and is set even when the
            ' numbers differ.
            If CommonFunctions.Substring(wpacktext, 0, 2).Equals("SQ") Then
                packflg = True
            End If

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Searches from ConstStartRow in column 2 for the first 合計 or 単位当り計 marker row, going on to
    ''' later sheets when a sheet runs out. It returns True only when that row has a numeric
    ''' quantity and a non-empty unit.
    ''' </summary>
    Private Function GetQuantity(ByVal sheet As Integer, ByVal columnindex As ConstructinColumnIndex, ByRef suryo As String, ByRef tani As String) As Boolean

        Dim result As Boolean = False
        Dim crow As Integer = columnindex.ConstStartRow
        Try
            ' sheet is passed by value, so moving forward here does not change the caller's index;
            ' the caller makes its own sheet active again afterwards.
            _npo.SetWorksheet(sheet)
            Do
                ' Either marker ends the search, so a 合計 row above a 単位当り計 row is the one used.
                If _npo.GetCellString(crow, 2, False, True).Equals("＊＊＊合計＊＊＊") Or
                    _npo.GetCellString(crow, 2, False, True).Equals("＊＊＊単位当り計＊＊＊") Then
                    suryo = _npo.GetCellString(crow, columnindex.Quantity, True, False)
                    tani = _npo.GetCellString(crow, columnindex.Unit, True, False)
                    ' The first marker row always stops the search, even when its values are
                    ' unusable. suryo and tani are overwritten in that case too, but the False
                    ' result tells the caller to ignore them.
                    If IsNumeric(suryo) And Not tani.Equals(String.Empty) Then
                        result = True
                        Exit Do
                    Else
                        Exit Do
                    End If
                End If
                crow += 1
                ' Each following sheet is searched from ConstStartRow again, and the search ends
                ' with False once the sheet index passes NumberOfSheets.
                If crow > _npo.LastRowNum Then
                    sheet = sheet + 1
                    If sheet > _npo.NumberOfSheets Then
                        Exit Do
                    End If
                    _npo.SetWorksheet(sheet)
                    crow = columnindex.ConstStartRow
                End If
            Loop
        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads one detail item whose name is on row and whose specification, quantity, unit and notes
    ''' sit on the next one or two rows. spich is set to 2 or 3 by the Nomal and Shutyu branches,
    ''' telling the caller whether the third row was taken into this item.
    ''' </summary>
    Private Function GetConstructionDetail(ByVal number As Integer, ByVal row As Integer, ByVal columnindex As ConstructinColumnIndex, ByRef spich As Integer) As Boolean

        Dim result As Boolean = True
        Dim detEntity As KoujiSekouUchiwakeDEntity
        Dim standard As String = String.Empty
        Dim kvalue As String = String.Empty
        Dim nvalue As String = String.Empty
        Dim value As String = String.Empty
        Dim bvalue As String = String.Empty
        Dim bikou1 As String = String.Empty

        Try
            ' An empty name cell means there is no item at this row; False is returned before
            ' anything is added.
            standard = _npo.GetCellString(row, columnindex.Standard, True, False)
            If standard.Equals(String.Empty) Then
                result = False
                Return result
            End If

            detEntity = New KoujiSekouUchiwakeDEntity
            detEntity.WorkKubun = Hent.WorkKubun
            detEntity.TypeNumber = Hent.TypeNumber
            detEntity.KoujiNumber = Hent.KoujiNumber
            ' The detail is tied to the most recent header through _uchiwakeNumber, so a detail
            ' read before any header gets whatever value that field holds.
            detEntity.UchiwakeNumber = _uchiwakeNumber
            detEntity.MeisaiGyoNumber = number
            ' The entity is added before its fields are filled, and it stays in _constDetail even
            ' if a later read throws or the type is not handled.
            _constDetail.Add(detEntity)
            Select Case columnindex.ConstructionType
                Case ConstructinColumnIndex.WorkTypeKbn.Nomal, ConstructinColumnIndex.WorkTypeKbn.Shutyu

                    detEntity.Meisyo = standard
                    standard = _npo.GetCellString(row + 1, columnindex.Standard, True, False)
                    detEntity.Kikaku = standard

                    ' The quantity is on the second row of the item; text that is not numeric
                    ' counts as 1.
                    standard = _npo.GetCellString(row + 1, columnindex.Quantity, True, False)
                    If IsNumeric(standard) Then
                        detEntity.Suryo = CDbl(standard)
                    Else
                        detEntity.Suryo = 1
                    End If

                    standard = _npo.GetCellString(row + 1, columnindex.Unit, True, False)
                    detEntity.TaniName = standard

                    ' The note cell on the name row can hold several values separated by spaces;
                    ' when it is empty, all three note fields are set to empty.
                    bikou1 = _npo.GetCellString(row, columnindex.Note, True, False)

                    If Not bikou1.Equals(String.Empty) Then
                        Dim buffers() As String = {String.Empty, String.Empty, String.Empty, String.Empty}
                        Dim spflag As Boolean = False
                        Dim kvalue2 As String = String.Empty
                        Dim spcindx As Integer = 0

                        ' Unlike the header split, any run of spaces, even a single one, starts a
                        ' new field. Only four fields fit; text past the fourth joins the fourth.
                        For i As Integer = 0 To bikou1.Length - 1
                            If bikou1.Substring(i, 1) = " " Then
                                If spflag = False Then
                                    spcindx += 1
                                    spflag = True
                                End If
                            Else
                                buffers(Math.Min(spcindx, 3)) += bikou1.Substring(i, 1)
                                spflag = False
                            End If
                        Next
                        ' Field 0 is always the first note. Field 1 is either a reference to
                        ' another 施工内訳 or a ZappiHosei value.
                        detEntity.Bikou1 = buffers(0)
                        ' A referenced breakdown is turned into the same "施工…号" form that
                        ' GetConstructionHeader gives its headers, so the reference can match a
                        ' header's UchiwakeNumber.
                        If InStr(buffers(1), "施工内訳") > 0 Then
                            Dim vnumber As String = String.Empty
                            vnumber = CommonFunctions.Substring(buffers(1), buffers(1).Length - 8)
                            vnumber = CommonFunctions.Substring(vnumber, 0, 6).Replace("-", String.Empty)
                            detEntity.Bikou2 = String.Format("施工{0}号", vnumber)
                        Else
                            detEntity.ZappiHosei = buffers(1)

                        End If

                        ' A reference in field 2 replaces any reference already taken from field
                        ' 1.
                        If InStr(buffers(2), "施工内訳") > 0 Then
                            Dim vnumber As String = String.Empty
                            vnumber = CommonFunctions.Substring(buffers(2), buffers(2).Length - 8)
                            vnumber = CommonFunctions.Substring(vnumber, 0, 6).Replace("-", String.Empty)
                            detEntity.Bikou2 = String.Format("施工{0}号", vnumber)
                        End If

                    Else
                        detEntity.Bikou1 = String.Empty
                        detEntity.Bikou2 = String.Empty
                        detEntity.ZappiHosei = String.Empty
                    End If

                    ' The third row decides whether this item spans three rows or whether that row
                    ' belongs to the next item.
                    standard = _npo.GetCellString(row + 2, columnindex.Standard, True, False)
                    kvalue = _npo.GetCellString(row + 2, columnindex.Unit, True, False)
                    nvalue = _npo.GetCellString(row + 2, columnindex.Note, True, False)
                    ' The same cell is read again with the third argument False so its first
                    ' character can be tested for a leading space.
                    value = _npo.GetCellString(row + 2, columnindex.Standard, False, False)

                    ' A third row with a specification and a note but no unit belongs to this item
                    ' only when its raw text starts with a half-width or full-width space;
                    ' otherwise it is left for the next item.
                    If Len(standard) > 0 AndAlso Len(kvalue) = 0 AndAlso Len(nvalue) > 0 Then
                        If Mid(value, 1, 1) = " " OrElse Mid(value, 1, 1) = "　" Then
                            spich = 3
                            If _npo.GetCellString(row + 2, columnindex.Note, True, False).Equals(nvalue) Then
                                detEntity.Tekiyo = standard
                            Else
                                detEntity.Tekiyo = nvalue
                            End If

                            detEntity.Bikou3 = _npo.GetCellString(row + 2, columnindex.Note, True, False)

                        Else
                            spich = 2
                            detEntity.Tekiyo = ""
                            detEntity.Bikou3 = ""
                        End If


                    ElseIf Len(detEntity.TaniName) > 0 AndAlso Len(kvalue) > 0 Then
                        ' Reached when this item has a unit and the third row has one too; the
                        ' third row is treated as part of the next item, so nothing is copied from
                        ' it.
                        spich = 2
                        detEntity.Tekiyo = ""
                        detEntity.Bikou3 = ""
                    Else
                        ' In every other case the third row's specification and note complete this
                        ' item.
                        spich = 3
                        detEntity.Tekiyo = standard
                        detEntity.Bikou3 = _npo.GetCellString(row + 2, columnindex.Note, True, False)
                    End If

                ' The Gensyu layouts always use three rows and fill two sets of name,
                ' specification and summary, one from the Standard column and one from the
                ' TokyoStandard column; spich is left unchanged here.
                Case ConstructinColumnIndex.WorkTypeKbn.NomalGensyu, ConstructinColumnIndex.WorkTypeKbn.ShutyuGensyu
                    detEntity.Meisyo = standard
                    standard = _npo.GetCellString(row + 1, columnindex.Standard, True, False)
                    detEntity.Kikaku = standard

                    standard = _npo.GetCellString(row + 2, columnindex.Standard, True, False)
                    detEntity.Tekiyo = standard

                    standard = _npo.GetCellString(row, columnindex.TokyoStandard, True, False)
                    detEntity.MeisyoTokyo = standard
                    standard = _npo.GetCellString(row + 1, columnindex.TokyoStandard, True, False)
                    detEntity.KikakuTokyo = standard
                    standard = _npo.GetCellString(row + 2, columnindex.TokyoStandard, True, False)
                    detEntity.TekiyoTokyo = standard


                    ' Each of the three rows gives its own note, so no splitting is done in this
                    ' layout.
                    detEntity.Bikou1 = _npo.GetCellString(row, columnindex.Note, True, False)
                    detEntity.Bikou2 = _npo.GetCellString(row + 1, columnindex.Note, True, False)
                    detEntity.Bikou3 = _npo.GetCellString(row + 2, columnindex.Note, True, False)

                ' Any other type returns False, but the entity added above stays in _constDetail.
                Case Else
                    result = False
                    Return result
            End Select

        Catch ex As Exception
            Logger.WriteError(ex)
            result = False
        End Try
        Return result

    End Function

End Class
End Namespace
