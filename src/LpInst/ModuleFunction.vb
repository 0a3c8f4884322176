Imports EldeBex.LpInst.ModuleMain
Imports System.IO
Imports System.Text

Namespace LpInst
''' <summary>
''' Holds database maintenance routines for the data folders under gsTargetPath &amp; "File\".
''' Probes classify a folder, or the whole setup, by reading settings and area tables. Copy helpers
''' rebuild regional price columns, and checks test values read from InstList.ini. Most Update
''' procedures open a source .mdb under gsAppPath once, then visit each target database, back it up,
''' copy tables and record that the step ran. The record is a version triple, a version-comment tag,
''' a marker file, a copied folder or a filled table. Most routines use On Error Resume Next, so a
''' failing statement is skipped and work continues.
''' </summary>
Module ModuleFunction

    ''' <summary>
    ''' Tells whether the shared File\LpSet.mdb has an Environ row with ID 60 whose SetName converts
    ''' to the number 1. The Update procedures use the answer to decide whether Book is copied alone
    ''' or with Book_D named first, and Update2019ValR0108 uses it to pick its Hiroshima label. A
    ''' missing file exits before any query. A missing row, or an error while opening or querying,
    ''' leaves the result False.
    ''' </summary>
    Private Function CheckIsDoboku() As Boolean
        On Error Resume Next

        CheckIsDoboku = False

        ' This is the single settings database beside the year folders, so within one run the
        ' answer is the same for every year folder an Update procedure visits.
        Dim sTarget = gsTargetPath & "File\LpSet.mdb"
        If Not File.Exists(sTarget) Then Exit Function

        Dim dbTarget = New ClassHandleDatabase
        dbTarget.ConnectionPath = sTarget : dbTarget.ConnectionOpen("")
        Using dt = dbTarget.DataTable("SELECT SetName FROM Environ WHERE [ID]=60;")
            ' Only the first returned row is read; further rows with ID 60, if any, are ignored.
            If dt.Rows.Count > 0 Then CheckIsDoboku = (ThatsNullNum(dt.Rows(0)("SetName")) = 1)
        End Using
        ' The connection is opened and closed on every call, so callers inside folder loops reopen
        ' LpSet.mdb once per folder.
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Tells whether the caller's open database has a Val_Ind row whose Code is the text '200'. The
    ''' caller owns the connection; this overload neither opens nor closes it. If the query raises
    ''' an error, the assignment is skipped and the result keeps the Boolean default False.
    ''' Update2020ValR0211 calls it on the open LpVal target to decide whether Val140_Ind is copied
    ''' with Val140_Ind_Kobe named first.
    ''' </summary>
    Private Function CheckIsKoube(ByRef dbTarget As ClassHandleDatabase) As Boolean
        On Error Resume Next

        CheckIsKoube = (dbTarget.ExecuteScalarInteger("SELECT COUNT(Code) FROM Val_Ind WHERE Code='200'") > 0)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Path overload: opens its own connection on sTargetVal, delegates to the connection overload
    ''' and closes again. It does not test File.Exists first; an error raised while opening or
    ''' querying is swallowed and the result stays False.
    ''' </summary>
    Private Function CheckIsKoube(ByVal sTargetVal As String) As Boolean
        On Error Resume Next

        Dim dbTarget = New ClassHandleDatabase
        dbTarget.ConnectionPath = sTargetVal : dbTarget.ConnectionOpen("")
        CheckIsKoube = CheckIsKoube(dbTarget)
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Tells whether Val120_Ind in the caller's open database has a row whose MdlIndex contains the
    ''' fixed half-width katakana marker text. Access INSTR returns a 1-based position or 0, so
    ''' "&gt; 0" means the marker occurs anywhere in the field. Callers use the result to pass the
    ''' _Shizuoka table names for Val120 and Val120s. The connection stays open for the caller.
    ''' </summary>
    Private Function CheckIsSizuoka(ByRef dbTarget As ClassHandleDatabase) As Boolean
        On Error Resume Next

        CheckIsSizuoka = (dbTarget.ExecuteScalarInteger("SELECT COUNT(StrtCode) FROM Val120_Ind WHERE INSTR(MdlIndex,'ｸﾞﾘｰﾝﾊﾞﾝｸ')>0;") > 0)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Path overload that returns False at once when the file is missing, and otherwise opens,
    ''' delegates and closes. The callers in this module pass their open LpVal connection to the
    ''' other overload instead, because Val120_Ind is read from LpVal.
    ''' </summary>
    Private Function CheckIsSizuoka(ByVal sTargetVal As String) As Boolean
        On Error Resume Next

        If Not File.Exists(sTargetVal) Then Return False

        Dim dbTarget = New ClassHandleDatabase
        dbTarget.ConnectionPath = sTargetVal : dbTarget.ConnectionOpen("")
        CheckIsSizuoka = CheckIsSizuoka(dbTarget)
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Reads every 地区名 row of the LpCri.mdb at sTargetCri and returns True at the first コメント
    ''' containing 岩手, 宮城 or 福島; the loop exits on that hit. The test runs in .NET over a full
    ''' SELECT, with each comment passed through ThatsNull before IndexOf. A missing file exits
    ''' before any assignment, giving the default False. The Val update procedures test this before
    ''' CheckIsKumamoto and CheckIsHiroshima, so a folder whose comments name several of these
    ''' groups gets disaster option 1.
    ''' </summary>
    Private Function CheckIsHisai3Ken(ByVal sTargetCri As String) As Boolean
        On Error Resume Next

        If Not File.Exists(sTargetCri) Then Exit Function

        ' Set after the existence check; the early exit above already returns False because a
        ' Boolean function result starts as False.
        CheckIsHisai3Ken = False
        Dim dbCri = New ClassHandleDatabase
        dbCri.ConnectionPath = sTargetCri : dbCri.ConnectionOpen("")
        Using dt_Cri = dbCri.DataTable("SELECT * FROM 地区名")
            For i = 0 To dt_Cri.Rows.Count - 1
                Dim sTarget = ThatsNull(dt_Cri.Rows(i)("コメント"))
                If (sTarget.IndexOf("岩手") > -1) OrElse (sTarget.IndexOf("宮城") > -1) OrElse (sTarget.IndexOf("福島") > -1) Then
                    CheckIsHisai3Ken = True
                    Exit For
                End If
            Next i
        End Using
        dbCri.ConnectionClose("") : dbCri.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Same full-table scan as CheckIsHisai3Ken, with the single name 熊本. The Val procedures test
    ''' it second, so it yields disaster option 2 only when none of the three names above matched.
    ''' Update2018ExpH3011 and Update2019ExpR0108 test it first among their checks, to choose a
    ''' _HisaiK Expenses table.
    ''' </summary>
    Private Function CheckIsKumamoto(ByVal sTargetCri As String) As Boolean
        On Error Resume Next

        If Not File.Exists(sTargetCri) Then Exit Function

        CheckIsKumamoto = False
        Dim dbCri = New ClassHandleDatabase
        dbCri.ConnectionPath = sTargetCri : dbCri.ConnectionOpen("")
        Using dt_Cri = dbCri.DataTable("SELECT * FROM 地区名")
            For i = 0 To dt_Cri.Rows.Count - 1
                Dim sTarget = ThatsNull(dt_Cri.Rows(i)("コメント"))
                If (sTarget.IndexOf("熊本") > -1) Then
                    CheckIsKumamoto = True
                    Exit For
                End If
            Next i
        End Using
        dbCri.ConnectionClose("") : dbCri.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Same kind of test done in SQL: INSTR counts 地区名 rows whose コメント contains 広島, and a count
    ''' above zero gives True. A missing file returns False before any connection is made. The Val
    ''' procedures rank it third, behind CheckIsHisai3Ken and CheckIsKumamoto. Update2019ExpR0108
    ''' tests it only after the Kumamoto test has failed.
    ''' </summary>
    Private Function CheckIsHiroshima(ByVal sTargetCri As String) As Boolean
        On Error Resume Next

        If Not File.Exists(sTargetCri) Then Exit Function

        Dim dbCri = New ClassHandleDatabase
        dbCri.ConnectionPath = sTargetCri : dbCri.ConnectionOpen("")
        CheckIsHiroshima = (dbCri.ExecuteScalarInteger("SELECT COUNT(コメント) FROM 地区名 WHERE INSTR(コメント,'広島')>0") > 0)
        dbCri.ConnectionClose("") : dbCri.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' General form of the prefecture test on a caller-owned connection. Single quotes in
    ''' sTargetPrefName are doubled so the name stays inside the SQL literal: a name written O'X
    ''' arrives as O''X in the statement and is compared as O'X. Update2019CriR0111 calls it with 山梨
    ''' to decide whether Cri_Base and Cri_Base_Ind are copied.
    ''' </summary>
    Private Function CheckIsTargetPref(ByVal dbTarget As ClassHandleDatabase, ByVal sTargetPrefName As String) As Boolean
        On Error Resume Next

        CheckIsTargetPref = (dbTarget.ExecuteScalarInteger("SELECT COUNT(コメント) FROM 地区名 WHERE INSTR(コメント,'" & Replace(sTargetPrefName, "'", "''") & "')>0") > 0)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Tells whether the LpCri.mdb at sTargetCri holds Cri_KB rows, by opening it, delegating to
    ''' the connection overload and closing. A missing file returns False without opening anything.
    ''' </summary>
    Private Function CheckIsKensetsubukka(ByVal sTargetCri As String) As Boolean
        On Error Resume Next

        If Not File.Exists(sTargetCri) Then Exit Function

        Dim dbCri = New ClassHandleDatabase
        dbCri.ConnectionPath = sTargetCri : dbCri.ConnectionOpen("")
        CheckIsKensetsubukka = CheckIsKensetsubukka(dbCri)
        dbCri.ConnectionClose("") : dbCri.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' True when COUNT(Code) over Cri_KB is positive. COUNT of a column skips nulls, so a table
    ''' holding only rows with a null Code counts as empty. Update2020CriR0211 uses it on its open
    ''' target to decide whether Cri_IndRelation and Cri_Relation are copied.
    ''' </summary>
    Private Function CheckIsKensetsubukka(ByVal dbTarget As ClassHandleDatabase) As Boolean
        On Error Resume Next

        CheckIsKensetsubukka = (dbTarget.ExecuteScalarInteger("SELECT COUNT(Code) FROM Cri_KB") > 0)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Replaces null Price1 through Price10 in Cri with zero, one UPDATE per column, building each
    ''' column name from the loop counter. Errors resume at the next statement, so a column that
    ''' fails (for example one the table does not have) is skipped and the later columns are still
    ''' processed.
    ''' </summary>
    Private Sub CheckCriNullPrice(ByRef db As ClassHandleDatabase)
        On Error Resume Next

        For i = 1 To 10
            db.Execute("UPDATE Cri SET Price" & i & "=0 WHERE IsNull(Price" & i & ");")
        Next i

        If Err.Number Then Err.Clear()
    End Sub


    ''' <summary>
    ''' Deletes from sTargetTable each row whose sTargetField equals a value in the same-named
    ''' column of dtSource, issuing one DELETE per source row. Empty or null source values are
    ''' skipped, so they never become a condition that would match blank keys. Values have single
    ''' quotes doubled; the table and field names go into the statement as given and must be plain
    ''' identifiers. An error on one row is swallowed and the loop moves on.
    ''' </summary>
    Private Sub DeleteData(ByRef dbTarget As ClassHandleDatabase, ByVal sTargetTable As String, ByVal sTargetField As String, ByRef dtSource As DataTable)
        On Error Resume Next

        For i = 0 To dtSource.Rows.Count - 1
            Dim sTargetVal = ThatsNull(dtSource.Rows(i)(sTargetField))
            If sTargetVal <> "" Then dbTarget.Execute("DELETE FROM " & sTargetTable & " WHERE " & sTargetField & "='" & Replace(sTargetVal, "'", "''") & "';")
        Next i

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Same count query as CheckIsTargetPref, on a caller-owned connection passed ByRef. It returns
    ''' True when a 地区名 comment contains sPrefName, with single quotes doubled for the literal.
    ''' </summary>
    Private Function CheckCriExistPref(ByRef dbTarget As ClassHandleDatabase, ByVal sPrefName As String) As Boolean
        On Error Resume Next

        CheckCriExistPref = (dbTarget.ExecuteScalarInteger("SELECT COUNT(コメント) FROM 地区名 WHERE INSTR(コメント,'" & Replace(sPrefName, "'", "''") & "')>0") > 0)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Refreshes the ten regional price columns Price1 to Price10 of sTable in the open target from
    ''' the same table in dbSource, then positions rows whose [Index] is still 0. After
    ''' MakeLinkTable, the statements below use LinkHikitugi as a table inside the target holding
    ''' the source rows. Each price UPDATE joins on Code, so only codes present on both sides
    ''' change. The 地区名 rows decide, per slot, whether a price is copied from a source column or
    ''' derived from another slot. Callers run CopyTable on the same table first, so new codes
    ''' already exist here.
    ''' </summary>
    Private Sub CopyCriPrice(ByRef dbSource As ClassHandleDatabase, ByRef dbTarget As ClassHandleDatabase, ByVal sTable As String)
        On Error Resume Next

        Dim sTargetCriInd As String
        Dim sCommentField As String
        ' The table name chooses the index table used for [Index] positioning and the 地区名 column
        ' that holds the slot recipes. Cri uses Cri_Ind and コメント; Cri_KB uses Cri_IndKB and
        ' コメント_建設物価. Any other name leaves both empty; the callers in this module pass only Cri.
        Select Case UCase(sTable)
            Case "CRI"
                sTargetCriInd = "Cri_Ind" : sCommentField = "コメント"
            Case "CRI_KB"
                sTargetCriInd = "Cri_IndKB" : sCommentField = "コメント_建設物価"
            Case Else
                sTargetCriInd = "" : sCommentField = ""
        End Select

        MakeLinkTable(dbSource, dbTarget, sTable, "LinkHikitugi")

        Using dt_Area = dbTarget.DataTable("SELECT * FROM 地区名")
            Dim sSetList = ""
            If dt_Area.Rows.Count > 0 Then
                ' Three ten-element arrays indexed by slot ID minus 1. bCopied marks slots filled
                ' from a source column; dCoefficient holds the factor and iCoefficient the base
                ' slot of a derived slot. Both numeric arrays start at zero, so a slot without a ×
                ' recipe is never derived.
                Dim bCopied(9) As Boolean
                Dim dCoefficient(9) As Decimal
                Dim iCoefficient(9) As Integer
                ' Each 地区名 row describes one slot: ID is the slot number and must be 1 to 10 to
                ' index the arrays, and the recipe column is split on commas. A second part equal
                ' to × marks a derived slot; any other second part is taken as a prefecture name
                ' whose source column is copied.
                For i = 0 To dt_Area.Rows.Count - 1
                    Dim iTargetIndex = ThatsNullInt(dt_Area.Rows(i)("ID"))
                    Dim sCoefficient = Split(ThatsNull(dt_Area.Rows(i)(sCommentField)), ",")
                    ' ReDim Preserve forces exactly three elements. A shorter split is padded with
                    ' Nothing, so parts 1 and 2 can always be indexed, and Trim of Nothing gives
                    ' an empty string. A longer split loses everything after the third part.
                    ReDim Preserve sCoefficient(2)
                    ' Derived slot. The recipe "単価3,×,105" on ID 5 stores base slot 3 (the 単価
                    ' prefix is removed before conversion) and factor 105/100 = 1.05 at index 4.
                    ' Price5 later becomes INT(Price3 * 1.05), so 2000 gives 2100. A third part
                    ' that converts to 0 leaves the factor at 0, which disables the slot.
                    If Trim(sCoefficient(1)) = "×" Then
                        dCoefficient(iTargetIndex - 1) = ThatsNullNum(sCoefficient(2)) / 100.0#
                        iCoefficient(iTargetIndex - 1) = ThatsNullInt(Replace(sCoefficient(0), "単価", ""))
                    Else
                        ' Copied slot: the trimmed second part goes through GetPrefFullName, and
                        ' the result is used as a column name of the source table. Only when
                        ' dbSource has that column is the slot marked copied and a term like
                        ' Cri.Price2=LinkHikitugi.<column> appended. Otherwise the slot stays
                        ' unmarked, has no factor, and keeps its current target price apart from
                        ' the null-to-zero pass.
                        Dim sTarget = Trim(sCoefficient(1))
                        Dim sPrefName = GetPrefFullName(sTarget)
                        If dbSource.IsExistDbField(sTable, sPrefName) Then
                            bCopied(iTargetIndex - 1) = True
                            sSetList = sSetList & "," & sTable & ".Price" & ThatsNull(iTargetIndex) & "=LinkHikitugi." & sPrefName
                        End If
                    End If
                Next i
                ' Each SET term was appended with a leading comma, so Mid from position 2 drops
                ' the first one. All copied slots are then written in one joined UPDATE; with no
                ' copied slot the statement is not issued at all.
                If sSetList <> "" Then
                    sSetList = Mid(sSetList, 2)
                    dbTarget.Execute("UPDATE " & sTable & " INNER JOIN LinkHikitugi ON " & sTable & ".Code=LinkHikitugi.Code SET " & sSetList)
                End If

                ' Derived slots get a second UPDATE after the copy, so a factor applies to a base
                ' slot that was just refreshed from the source. A slot gets a term only when it
                ' was not copied and both its factor and base slot are non-zero. INT drops the
                ' fraction: a base of 1999 with factor 1.05 gives 2098.95 and stores 2098.
                sSetList = ""
                For i = 1 To 10
                    If Not bCopied(i - 1) Then
                        If dCoefficient(i - 1) <> 0 And iCoefficient(i - 1) <> 0 Then
                            sSetList = sSetList & "," & sTable & ".Price" & ThatsNull(i) & "=INT(" & sTable & ".Price" & ThatsNull(iCoefficient(i - 1)) & "*" & ThatsNull(dCoefficient(i - 1)) & ")"
                        End If
                    End If
                Next i
                If sSetList <> "" Then
                    sSetList = Mid(sSetList, 2)
                    dbTarget.Execute("UPDATE " & sTable & " INNER JOIN LinkHikitugi ON " & sTable & ".Code=LinkHikitugi.Code SET " & sSetList)
                End If

                ' Any slot still null becomes 0, but only for codes joined to LinkHikitugi, so
                ' target rows with no source counterpart keep their nulls. There is one statement
                ' per slot, so an error in one slot does not stop the others.
                For i = 1 To 10
                    dbTarget.Execute("UPDATE " & sTable & " INNER JOIN LinkHikitugi ON " & sTable & ".Code=LinkHikitugi.Code SET " & sTable & ".Price" & ThatsNull(i) & "=0 WHERE ISNULL(" & sTable & ".Price" & ThatsNull(i) & ")")
                Next i

                ' Rows still at [Index] 0 are placed at the end of their group. For each, the
                ' index-table row with StrtCode ≤ Code < EndCode (compared as text) defines the
                ' group; the highest [Index] among the table's codes in that range is read, and
                ' the row receives that value plus one. Rows are taken in Code order and each
                ' UPDATE is seen by the next MAX query. So two new codes in a group whose highest
                ' index is 12 become 13 and 14.
                Using dt_Target As DataTable = dbTarget.DataTable("SELECT * FROM " & sTable & " WHERE [Index]=0 ORDER BY Code;")
                    For i = 0 To dt_Target.Rows.Count - 1
                        Dim sTargetCd = Replace(ThatsNull(dt_Target.Rows(i)("Code")), "'", "''")
                        Using dt_CriInd As DataTable = dbTarget.DataTable("SELECT * FROM " & sTargetCriInd & " WHERE [StrtCode]<='" & sTargetCd & "' AND [EndCode]>'" & sTargetCd & "';")
                            ' When no group covers the code, the row stays at 0; when several do,
                            ' only the first row returned is used.
                            If dt_CriInd.Rows.Count > 0 Then
                                Dim iTarget = dbTarget.ExecuteScalarInteger("SELECT MAX([Index]) FROM " & sTable & " WHERE Code>='" & Replace(ThatsNull(dt_CriInd.Rows(0)("StrtCode")), "'", "''") & "' AND Code<'" & Replace(ThatsNull(dt_CriInd.Rows(0)("EndCode")), "'", "''") & "';")
                                ' When the highest index read is 0, the row is left at 0 rather
                                ' than numbered from 1.
                                If iTarget > 0 Then dbTarget.Execute("UPDATE " & sTable & " SET [Index]=" & (iTarget + 1).ToString & " WHERE Code='" & sTargetCd & "';")
                            End If
                        End Using
                    Next i
                End Using
            End If
        End Using
        ' The link table is dropped whether or not 地区名 had rows, so no LinkHikitugi table is left
        ' in the target after this routine.
        If dbTarget.IsExistTable("LinkHikitugi") Then dbTarget.Execute("DROP Table LinkHikitugi;")
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Checks lValue against a number built from two strings that GetCdNo reads from InstList.ini.
    ''' Fixed character slices of CdNo and KeyCode are weighted and summed into an Integer, and the
    ''' result is True only when the sum equals lValue. A missing file, or an empty CdNo or KeyCode,
    ''' returns False. Update2018CriInsertKB refuses to run unless this check passes.
    ''' </summary>
    Friend Function CheckNumber(ByVal lValue As Integer) As Boolean
        On Error Resume Next

        Dim sCdNo = ""
        Dim sKey = ""
        If GetCdNo(sCdNo, sKey) = False Then
            Return False
        End If
        If sCdNo = "" Or sKey = "" Then
            Return False
        End If

        Dim nCd1 As Integer
        Dim nCd2 As Integer
        Dim nCd3 As Integer
        Dim nCd4 As Integer
        ' Mid is 1-based, so Mid(sCdNo, 6, 2) takes characters 6 and 7. Val turns a slice into a
        ' number and gives 0 for text without a leading number, whereas CDbl raises on text it
        ' cannot convert, including an empty slice. Under Resume Next a raised error skips the
        ' whole assignment and leaves that part at 0. Slices past the end of a short string come
        ' back shorter or empty.
        nCd1 = Val(Mid(sCdNo, 6, 2)) * 10000 + Val(CStr(CDbl(Mid(sCdNo, 5, 2)) * 27)) - Val(CStr(CDbl(Mid(sCdNo, 6, 3)) * 17))
        nCd2 = Val(Mid(sKey, 1, 4)) * 5 + Val(Mid(sKey, 5, 2)) + Val(CStr(CDbl(Mid(sKey, 6, 3)) * 23))
        ' Worked term: with KeyCode "12345678" and 5 as the fourth character of CdNo, the product
        ' is 2 × 5 × 34 = 340. Adding the eighth KeyCode character, 8, gives 348.
        nCd3 = Val(Mid(sKey, 2, 1)) * Val(Mid(sCdNo, 4, 1)) * Val(Mid(sKey, 3, 2)) + Val(Mid(sKey, 8, 1))
        ' Adds the first four and the next four characters of each string as numbers; CdNo
        ' "12345678" contributes 1234 + 5678 = 6912.
        nCd4 = Val(Mid(sCdNo, 1, 4)) + Val(Mid(sCdNo, 5, 4)) + Val(Mid(sKey, 1, 4)) + Val(Mid(sKey, 5, 4))
        Dim nCd As Integer
        nCd = nCd1 + nCd2 + nCd3 + nCd4

        CheckNumber = (nCd = lValue)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Works like CheckNumber, but the weighted sum of CdNo and KeyCode slices uses other weights
    ''' and an added constant. The sum becomes an eight-character code that is looked up in a list
    ''' carried by sValue. The list is decrypted with a key made of GetShortP, an underscore and
    ''' GetLongP, and is read as comma-separated. Update2019CopyCriValR0110 and
    ''' Update2020CopyCriValR0210 refuse to run unless this returns True.
    ''' </summary>
    Friend Function CheckNumberB(ByVal sValue As String) As Boolean
        On Error Resume Next

        Dim sCdNo = ""
        Dim sKey = ""
        If GetCdNo(sCdNo, sKey) = False Then
            Return False
        End If
        If sCdNo = "" Or sKey = "" Then
            Return False
        End If

        Dim nCd1 As Integer
        Dim nCd2 As Integer
        Dim nCd3 As Integer
        Dim nCd4 As Integer
        nCd1 = Val(Mid(sCdNo, 6, 2)) * 123123 + Val(CStr(CDbl(Mid(sCdNo, 5, 2)) * 28)) - Val(CStr(CDbl(Mid(sCdNo, 6, 3)) * 9)) + 123456789
        nCd2 = Val(Mid(sKey, 1, 4)) * 5697 + Val(Mid(sKey, 5, 2)) + Val(CStr(CDbl(Mid(sKey, 6, 3)) * 1123))
        nCd3 = Val(Mid(sKey, 2, 1)) * Val(Mid(sCdNo, 4, 1)) * Val(Mid(sKey, 3, 2)) + Val(Mid(sKey, 8, 1))
        nCd4 = Val(Mid(sCdNo, 1, 4)) + Val(Mid(sCdNo, 5, 4)) + Val(Mid(sKey, 1, 4)) + Val(Mid(sKey, 5, 4))
        Dim nCd As Integer
        nCd = nCd1 + nCd2 + nCd3 + nCd4
        ' The sum is left-padded with zeros and cut to its last eight characters. So 4567 becomes
        ' "00004567", while a nine-digit sum such as 135000123 keeps only "35000123".
        Dim sCd = Right("0000000000" & CStr(nCd), 8)

        Dim sHeader = ","
        Dim sHeaderLast = GetShortP() & "_" & GetLongP()
        ' The decrypted list is wrapped in commas so every entry, first and last included, is
        ' bounded by commas. The InStr below then matches whole entries only, so "00004567" is not
        ' found inside an entry "100004567".
        sValue = sHeader & DecryptString(sValue, sHeaderLast) & ","
        ' Counts commas as the length lost when they are removed: ",a,b," has five characters and
        ' two after removal, so three commas. A list with more than 1000 commas is rejected before
        ' the lookup.
        If Len(sValue) - Len(Replace(sValue, ",", "")) > 1000 Then
            Return False
        End If

        CheckNumberB = (InStr(sValue, "," & sCd & ",") > 0)

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Reads InstList.ini in gsTargetPath line by line and returns, through the ByRef arguments,
    ''' the text after "CdNo," and after "KeyCode,". If a prefix occurs on several lines the last
    ''' one wins; a prefix that never occurs leaves that argument as passed in. The result is True
    ''' whenever the file exists, even if neither value was found, so callers also test for empty
    ''' strings. The fixed file number 1 must not be open elsewhere while this runs.
    ''' </summary>
    Private Function GetCdNo(ByRef sCdNo As String, ByRef sKey As String) As Boolean
        On Error Resume Next

        GetCdNo = False
        If Not File.Exists(gsTargetPath & "InstList.ini") Then Exit Function

        FileOpen(1, gsTargetPath & "InstList.ini", OpenMode.Input)
        Do While Not EOF(1)
            Dim sTemp As String
            sTemp = LineInput(1)
            If Left(sTemp, 5) = "CdNo," Then sCdNo = Right(sTemp, Len(sTemp) - 5)
            If Left(sTemp, 8) = "KeyCode," Then sKey = Right(sTemp, Len(sTemp) - 8)
        Loop
        FileClose(1)
        GetCdNo = True

        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' Turns Text, a run of three-digit decimal groups, into bytes and runs them through
    ''' EncryptByte with Key; the result is decoded as code page 932 (Shift JIS). EncryptByte XORs
    ''' with a keystream that depends only on the key, so the same call that produced the bytes
    ''' restores them. Text is expected to be a multiple of three characters, and each group must
    ''' fit a Byte (0 to 255). There is no error handler here, so a failure goes to the caller's
    ''' handler.
    ''' </summary>
    Private Function DecryptString(ByRef Text As String, ByRef Key As String) As String
        Dim lngPtr As Integer
        Dim intPtr As Integer
        Dim byteData() As Byte
        Dim byteResult() As Byte

        intPtr = 0
        ' Example of the grouping: a Text of "065066" has length 6 and gives an array of two
        ' bytes. The loop reads positions 1 and 4, storing 65 and 66.
        ReDim byteData(CInt(Len(Text) / 3) - 1)
        For lngPtr = 1 To Len(Text) Step 3
            byteData(intPtr) = CType(ThatsNullNum(Mid(Text, lngPtr, 3)), Byte)
            intPtr = intPtr + 1
        Next lngPtr

        ReDim byteResult(0)
        EncryptByte(byteData, Key, byteResult)

        DecryptString = Encoding.GetEncoding(932).GetString(byteResult)

    End Function

    ''' <summary>
    ''' Builds a 256-entry permutation from Password (RC4 key scheduling), then XORs each byte of
    ''' byteArray with the next keystream byte and returns the bytes in byteResult. An empty
    ''' password, or an input whose upper bound is 0 (a single byte), returns one zero byte instead.
    ''' byteResult is set to the same array object as byteArray, so the caller's input array is
    ''' changed in place as well.
    ''' </summary>
    Private Sub EncryptByte(ByVal byteArray() As Byte, ByVal Password As String, ByRef byteResult() As Byte)
        On Error Resume Next

        Dim ArrayKey(255) As Integer
        Dim bytePassword() As Byte
        Dim CodClave As Integer
        Dim CodData As Integer
        Dim nPtr As Integer
        Dim bytePtr As Integer

        If Len(Password) = 0 Then
            ReDim byteResult(0)
            Exit Sub
        End If

        If UBound(byteArray) = 0 Then
            ReDim byteResult(0)
            Exit Sub
        End If

        bytePassword = Encoding.GetEncoding(932).GetBytes(Password)

        For nPtr = 0 To 255
            ArrayKey(nPtr) = nPtr
        Next nPtr

        nPtr = 0 : CodClave = 0 : CodData = 0 : nPtr = 0

        For nPtr = 0 To 255
            ' Key scheduling: j becomes (j + S[i] + key[i mod key length]) mod 256, then S[i] and
            ' S[j] are swapped, once for each of the 256 positions.
            CodClave = (CodClave + ArrayKey(nPtr) + bytePassword(nPtr Mod Len(Password))) Mod 256
            bytePtr = ArrayKey(nPtr)
            ArrayKey(nPtr) = ArrayKey(CodClave)
            ArrayKey(CodClave) = bytePtr
        Next nPtr
        ' Both counters are reset to zero between the scheduling loop and the output loop, as the
        ' keystream step expects.
        nPtr = 0 : CodClave = 0 : CodData = 0

        byteResult = byteArray
        ' Keystream: i steps by one, j adds S[i], the two entries are swapped, and S[(S[i] + S[j])
        ' mod 256] is XORed into the current byte.
        For nPtr = 0 To UBound(byteArray)
            CodClave = (CodClave + 1) Mod 256
            CodData = (CodData + ArrayKey(CodClave)) Mod 256
            bytePtr = ArrayKey(CodClave)
            ArrayKey(CodClave) = ArrayKey(CodData)
            ArrayKey(CodData) = bytePtr
            byteResult(nPtr) = byteResult(nPtr) Xor ArrayKey((ArrayKey(CodClave) + ArrayKey(CodData)) Mod 256)
        Next nPtr
    End Sub

    ''' <summary>
    ''' 労務更新
    ''' </summary>
    Private Sub UpdateRoumuPrice(ByRef dbSource As ClassHandleDatabase, ByRef dbTarget As ClassHandleDatabase)
        ' Brings Cri in the open target in line with dbSource's Cri. Codes missing from the target
        ' are inserted, and name, standard and unit are refreshed for every shared code. The price
        ' slots then follow the same 地区名 recipe as CopyCriPrice, fixed to the コメント column, and
        ' remaining nulls become 0. Unlike CopyCriPrice, it adds rows itself and does not position
        ' [Index]. The callers tag the database with a version comment right after it returns.
        On Error Resume Next

        MakeLinkTable(dbSource, dbTarget, "Cri", "LinkHikitugi")

        ' The RIGHT JOIN with Cri.Code Is Null selects codes present in LinkHikitugi but absent
        ' from Cri. Only the four text columns are inserted, so new rows start with null prices
        ' until a slot is copied or derived, or the final pass sets it to 0.
        dbTarget.Execute("INSERT INTO [Cri] ([Code],[cName],[cStand],[cUnit]) SELECT LinkHikitugi.[Code],LinkHikitugi.[cName],LinkHikitugi.[cStand],LinkHikitugi.[cUnit] FROM [LinkHikitugi] WHERE Code IN (SELECT LinkHikitugi.Code FROM Cri RIGHT JOIN LinkHikitugi ON Cri.Code = LinkHikitugi.Code WHERE Cri.Code Is Null);")

        ' Runs after the insert, so the rows just added are covered too; it overwrites cName,
        ' cStand and cUnit for every code present on both sides.
        dbTarget.Execute("UPDATE Cri INNER JOIN LinkHikitugi ON Cri.Code=LinkHikitugi.Code SET Cri.[Code]=LinkHikitugi.[Code],Cri.[cName]=LinkHikitugi.[cName],Cri.[cStand]=LinkHikitugi.[cStand],Cri.[cUnit]=LinkHikitugi.[cUnit];")

        '-- 物価更新
        Using dt_Area = dbTarget.DataTable("SELECT * FROM 地区名")
            Dim sSetList = ""
            If dt_Area.Rows.Count > 0 Then
                Dim bCopied(9) As Boolean
                Dim dCoefficient(9) As Decimal
                Dim iCoefficient(9) As Integer
                ' Same slot recipe as CopyCriPrice: "単価N,×,P" derives the slot from PriceN × P /
                ' 100, and any other second part names a prefecture column to copy. ID must be 1
                ' to 10.
                For i = 0 To dt_Area.Rows.Count - 1
                    Dim iTargetIndex = ThatsNullInt(dt_Area.Rows(i)("ID"))
                    Dim sCoefficient = Split(ThatsNull(dt_Area.Rows(i)("コメント")), ",")
                    ReDim Preserve sCoefficient(2)
                    If Trim(sCoefficient(1)) = "×" Then
                        dCoefficient(iTargetIndex - 1) = ThatsNullNum(sCoefficient(2)) / 100.0#
                        iCoefficient(iTargetIndex - 1) = ThatsNullInt(Replace(sCoefficient(0), "単価", ""))
                    Else
                        Dim sTarget = Trim(sCoefficient(1))
                        Dim sPrefName = GetPrefFullName(sTarget)
                        If dbSource.IsExistDbField("Cri", sPrefName) Then
                            bCopied(iTargetIndex - 1) = True
                            sSetList = sSetList & ",Cri.Price" & ThatsNull(iTargetIndex) & "=LinkHikitugi." & sPrefName
                        End If
                    End If
                Next i
                If sSetList <> "" Then
                    sSetList = Mid(sSetList, 2)
                    dbTarget.Execute("UPDATE Cri INNER JOIN LinkHikitugi ON Cri.Code=LinkHikitugi.Code SET " & sSetList)
                End If

                sSetList = ""
                ' Derived slots are written after the copy pass. With factor 1.05 on base slot 3,
                ' a freshly copied Price3 of 3000 gives 3150, and 2999 gives INT(3148.95) = 3148.
                For i = 1 To 10
                    If Not bCopied(i - 1) Then
                        If dCoefficient(i - 1) <> 0 And iCoefficient(i - 1) <> 0 Then
                            sSetList = sSetList & ",Cri.Price" & ThatsNull(i) & "=INT(Cri.Price" & ThatsNull(iCoefficient(i - 1)) & "*" & ThatsNull(dCoefficient(i - 1)) & ")"
                        End If
                    End If
                Next i
                If sSetList <> "" Then
                    sSetList = Mid(sSetList, 2)
                    dbTarget.Execute("UPDATE Cri INNER JOIN LinkHikitugi ON Cri.Code=LinkHikitugi.Code SET " & sSetList)
                End If

                For i = 1 To 10
                    dbTarget.Execute("UPDATE Cri INNER JOIN LinkHikitugi ON Cri.Code=LinkHikitugi.Code SET Cri.Price" & ThatsNull(i) & "=0 WHERE ISNULL(Cri.Price" & ThatsNull(i) & ")")
                Next i
            End If
        End Using

        If dbTarget.IsExistTable("LinkHikitugi") Then dbTarget.Execute("DROP Table LinkHikitugi;")

        If Err.Number Then Err.Clear()
    End Sub

#Region " H30.11時点更新（物価）"

    ''' <summary>
    ''' Price update for the 平成30年度 folder only. The order is: version check, close and back up,
    ''' reopen, check the source file, copy Cri rows keyed by Code, fill the price slots with
    ''' CopyCriPrice, and last, write the same version triple that was tested.
    ''' </summary>
    Friend Sub Update2018CriH3011()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        ' Choose(i, …) returns the folder name for i, so with a loop bound of 1 exactly one folder
        ' is visited. Adding a name to Choose and raising the bound would add folders.
        For i = 1 To 1
            sTargetDir = gsTargetPath & "File\" & ThatsNull(Choose(i, "平成30年度")) & "\LpCri.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            ' The work runs only when CheckDBVersion returns False for 2018,1,1. The connection is
            ' closed so this object does not hold the file open while MakeBackupFile runs, then
            ' reopened on the same object.
            If Not CheckDBVersion(dbTarget, 2018, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                '-- 単価元コピー（単価元データベース）
                sTargetSource = gsAppPath & "LpCri201811.mdb"
                ' A missing source closes the target and leaves the procedure. dbSource was never
                ' opened, so nothing else needs closing, and the backup just made remains.
                If Not File.Exists(sTargetSource) Then dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose() : Exit Sub

                dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

                '-- 物価
                CopyTable(dbSource, dbTarget, "Cri", , "Code")

                '-- 物価更新
                CopyCriPrice(dbSource, dbTarget, "Cri")

                '-- DBバージョン
                LetDBVersionString(dbTarget, "2018,1,1")

                '-- データベースを閉じる
                dbSource.ConnectionClose("") : dbSource.ConnectionDispose()
            End If

            '-- データベースを閉じる
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H30.11時点更新"

    ''' <summary>
    ''' Updates LpVal.mdb of the 平成30年度 folder from one source file, opened before the loop and
    ''' closed after it. Tables are copied in a fixed order, and progress is shown by writing a
    ''' percentage after the saved DialogWait.Message2 text. Three choices are made per folder: the
    ''' disaster option from the folder's LpCri.mdb, the Book variant from CheckIsDoboku, and the
    ''' Val120 variants from CheckIsSizuoka on the open LpVal.
    ''' </summary>
    Friend Sub Update2018ValH3011()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal201811.mdb"
        ' Without the source file, nothing is opened and no folder is touched.
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        ' nDisasterOption is 1 when the folder's 地区名 names 岩手, 宮城 or 福島, otherwise 2 when it names
        ' 熊本, otherwise 0. The tests run in that order, once per folder.
        Dim nDisasterOption As Integer
        ' The base message is saved once so each later progress assignment replaces the percentage
        ' instead of adding to the previous one.
        Dim sMessage2 = DialogWait.Message2
        For i = 1 To 1
            sTargetDir = gsTargetPath & "File\" & ThatsNull(Choose(i, "平成30年度")) & "\LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2018, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                ' Reopened on the same object after the backup; every step below uses this
                ' connection until the close at the end of the iteration.
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                '-- 造園時の被災
                If CheckIsHisai3Ken(gsTargetPath & "File\" & ThatsNull(Choose(i, "平成30年度")) & "\LpCri.mdb") Then
                    nDisasterOption = 1
                Else
                    If CheckIsKumamoto(gsTargetPath & "File\" & ThatsNull(Choose(i, "平成30年度")) & "\LpCri.mdb") Then
                        nDisasterOption = 2
                    Else
                        nDisasterOption = 0
                    End If
                End If

                If Not CheckIsDoboku() Then
                    ' The Doboku flag comes from the shared LpSet.mdb, so every year folder
                    ' receives the same Book choice.
                    CopyTable(dbSource, dbTarget, "Book")
                Else
                    CopyTable(dbSource, dbTarget, "Book_D,Book")
                End If

                ' The last argument hands CopyTable the key columns for this table, here Kind, Col
                ' and HC; calls without it pass no key list.
                CopyTable(dbSource, dbTarget, "PlantTable", , "Kind,Col,HC")

                CopyTable(dbSource, dbTarget, "Special_Package", , "SpecialCode")
                DialogWait.Message2 = sMessage2 & " 10%"
                CopyTable(dbSource, dbTarget, "SpeExe", , "Special")
                ' SpeExe is copied first. Then DeleteTable receives SpeExe_Delete ahead of SpeExe
                ' with the same Special key, so the delete step follows the copy.
                DeleteTable(dbSource, dbTarget, "SpeExe_Delete,SpeExe", , "Special")

                '-- 説明書
                Select Case nDisasterOption
                    ' Option 0 passes only the regular table; options 1 and 2 pass a _Hisai or
                    ' _HisaiK name ahead of the same regular name. nDisasterOption takes only 0, 1
                    ' or 2 in this procedure, so each of these Select blocks runs exactly one
                    ' copy.
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val_IndExplain")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val_IndExplain_Hisai,Val_IndExplain")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val_IndExplain_HisaiK,Val_IndExplain")
                End Select
                DialogWait.Message2 = sMessage2 & " 30%"

                '020 宿舎
                HikitugiUserDataBefore(dbSource, dbTarget, "Val120")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val120s")
                ' Each table group is bracketed: HikitugiUserDataBefore for the group's tables,
                ' then its CopyTable calls, then HikitugiUserDataAfter for the same tables. The
                ' Shizuoka test reads Val120_Ind of this open LpVal.
                If Not CheckIsSizuoka(dbTarget) Then
                    '-- 調整
                    CopyTable(dbSource, dbTarget, "Val120")
                    '-- 項目・歩掛り
                    CopyTable(dbSource, dbTarget, "Val120s")
                Else
                    '-- 調整
                    CopyTable(dbSource, dbTarget, "Val120_Shizuoka,Val120")
                    '-- 項目・歩掛り
                    CopyTable(dbSource, dbTarget, "Val120s_Shizuoka,Val120s")
                End If
                HikitugiUserDataAfter(dbSource, dbTarget, "Val120")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val120s")

                '-- 130 運転手（一般） (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val130")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val130s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val130")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val130_Ind")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val130s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val130")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val130s")

                '-- 150 ガソリン-> (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val150")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val150s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val150")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val150s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val150")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val150s")

                HikitugiUserDataBefore(dbSource, dbTarget, "Val190")
                CopyTable(dbSource, dbTarget, "Val190")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val190")

                DialogWait.Message2 = sMessage2 & " 40%"

                '-- 400 処分費
                HikitugiUserDataBefore(dbSource, dbTarget, "Val400")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val400s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val400")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val400s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val400")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val400s")

                '-- 450 その他係員
                HikitugiUserDataBefore(dbSource, dbTarget, "Val450")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val450")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val450")

                DialogWait.Message2 = sMessage2 & " 70%"

                '-- 700 労災保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val700")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val700s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val700")
                '-- 項目
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val700_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val700_Ind_Hisai,Val700_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val700_Ind_HisaiK,Val700_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val700s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val700")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val700s")

                '-- 710 雇用保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val710")
                '-- 項目
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val710_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val710_Ind_Hisai,Val710_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val710_Ind_HisaiK,Val710_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val710s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710s")

                '-- 720 健康保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val720")
                '-- 項目
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val720_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val720_Ind_Hisai,Val720_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val720_Ind_HisaiK,Val720_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val720s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720s")

                '-- 740 年金保険料率
                HikitugiUserDataBefore(dbSource, dbTarget, "Val740")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val740")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val740")

                '-- 750 年金保険料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val750")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val750")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val750")

                '-- 760
                HikitugiUserDataBefore(dbSource, dbTarget, "Val760")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val760")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val760")

                '-- 790 自動車運転者取得費 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val790")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val790s")
                '-- 項目
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val790")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val790_Hisai,Val790")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val790_HisaiK,Val790")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val790s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val790")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val790s")

                DialogWait.Message2 = sMessage2 & " 80%"

                '-- 800 労働者派遣料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val800")
                CopyTable(dbSource, dbTarget, "Val800")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val800")

                '-- 810 建設機械燃料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val810")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val810s")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val810")
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val810_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val810_Ind_Hisai,Val810_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val810_Ind_HisaiK,Val810_Ind")
                End Select
                CopyTable(dbSource, dbTarget, "Val810s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val810")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val810s")

                '-- 850 市場単価等(H11追加)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val850")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val850")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val850")

                DialogWait.Message2 = sMessage2 & " 90%"

                '-- 890
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val890_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val890_Ind_Hisai,Val890_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val890_Ind_HisaiK,Val890_Ind")
                End Select

                ' The version triple is written after the last group, at the end of the gated
                ' block, matching the 2018,1,1 tested above.
                LetDBVersionString(dbTarget, "2018,1,1")

            End If

            ' The target is closed and disposed on each iteration. In the multi-folder procedures
            ' the same object is reopened for the next folder by setting ConnectionPath again.
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpExp.mdb of 平成30年度 at 2018,1,2. Every Expenses row with Big=4 is deleted before the
    ''' copy, so none of that group's earlier rows survive apart from what the copy adds. The
    ''' Expenses source names depend only on the Kumamoto test. ExpOption is then copied keyed by
    ''' Big and Mdl.
    ''' </summary>
    Friend Sub Update2018ExpH3011()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpExp201811.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        For i = 1 To 1
            sTargetDir = gsTargetPath & "File\" & ThatsNull(Choose(i, "平成30年度")) & "\LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2018, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                dbTarget.Execute("DELETE FROM Expenses WHERE Big=4")

                '-- 造園時の被災
                If Not CheckIsKumamoto(gsTargetPath & "File\" & ThatsNull(Choose(i, "平成30年度")) & "\LpCri.mdb") Then
                    CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")
                Else
                    CopyTable(dbSource, dbTarget, "Expenses_HisaiK,Expenses", , "Big,Mdl,Sml")
                End If

                CopyTable(dbSource, dbTarget, "ExpOption", , "Big,Mdl")

                LetDBVersionString(dbTarget, "2018,1,2")

            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates the shared LpSet.mdb at 2018,1,1 by copying Setting keyed by Type and Name.
    ''' </summary>
    Friend Sub Update2018SetH3011()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpSet201811.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        sTargetDir = gsTargetPath & "File\LpSet.mdb"
        ' When the target is missing, the GoTo skips its open and close, since dbTarget was never
        ' opened, but still reaches the source close at NEXT_isd.
        If Not File.Exists(sTargetDir) Then GoTo NEXT_isd
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

        If Not CheckDBVersion(dbTarget, 2018, 1, 1) Then
            dbTarget.ConnectionClose("")
            MakeBackupFile(sTargetDir)
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            CopyTable(dbSource, dbTarget, "Setting", , "Type,Name")

            '-- DBバージョン
            LetDBVersionString(dbTarget, "2018,1,1")
        End If

        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

NEXT_isd:
        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H31.3時点更新（労務単価）"

    ''' <summary>
    ''' Copies the 平成30年度 folder into a new folder named for the labor update and applies labor
    ''' prices to the copy's LpCri.mdb, leaving the original folder as it was. It then stores the
    ''' new folder's name in LpSet.mdb and LpSetMinPrice.mdb.
    ''' </summary>
    Friend Sub Update2018CriH3103()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        Dim sSourceFolder = gsTargetPath & "File\平成30年度\"
        Dim sTargetFolder = gsTargetPath & "File\平成30年度(H31年3月労務更新)\"
        ' The new folder's existence is the only run-once guard: once it exists the procedure ends
        ' at once, whatever its LpCri.mdb contains. MultiFileCopy fills it from 平成30年度 before the
        ' source file is even checked.
        If Directory.Exists(sTargetFolder) Then Exit Sub
        MultiFileCopy(sSourceFolder & "*.*", sTargetFolder, True, False)

        sTargetSource = gsAppPath & "LpData2018H3103.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        sTargetDir = sTargetFolder & "\LpCri.mdb"
        If File.Exists(sTargetDir) Then
            '-- バックアップ作成
            MakeBackupFile(sTargetDir)
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            UpdateRoumuPrice(dbSource, dbTarget)
            '-- 労務補正
            CopyTable(dbSource, dbTarget, "RoumuHosei")
            ' Both tags are written here. Update2018CriH3104 handles only databases that carry
            ' ,労務更新 or ,メンテナンス and lack ,労務更新H3104, so it leaves this copy alone.
            LetDBVersionComment(dbTarget, ",労務更新", True)
            LetDBVersionComment(dbTarget, ",労務更新H3104", True)
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
        End If
        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        ' These writes run whether or not the copy held an LpCri.mdb. Environ row 110 receives the
        ' folder name as SetName. The Setting row 制限価格DbPath2 in LpSetMinPrice.mdb is inserted
        ' when its count is 0 and updated otherwise, so repeated runs do not add a second row.
        sTargetDir = gsTargetPath & "File\LpSet.mdb"
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        dbTarget.Execute("UPDATE Environ SET SetName='平成30年度(H31年3月労務更新)' WHERE [ID]=110;")
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        sTargetDir = gsTargetPath & "File\LpSetMinPrice.mdb"
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        If dbTarget.ExecuteScalarInteger("SELECT COUNT(Type) FROM Setting WHERE [Type]=1 AND [Name]='制限価格DbPath2';") = 0 Then
            dbTarget.Execute("INSERT INTO Setting (Type,Name,StrValue) VALUES (1,'制限価格DbPath2','平成30年度(H31年3月労務更新)')")
        Else
            dbTarget.Execute("UPDATE Setting SET StrValue='平成30年度(H31年3月労務更新)' WHERE [Type]=1 AND [Name]='制限価格DbPath2';")
        End If
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Adds Cri_IndKB and the related tables listed below to each LpCri.mdb under File\ whose
    ''' Cri_IndKB is empty, but only after CheckNumber accepts lValue. A rejected value or a missing
    ''' source shows a message and changes nothing. The empty-table test is the only guard, so a
    ''' database that already has Cri_IndKB rows is skipped and a rerun adds nothing.
    ''' </summary>
    Friend Sub Update2018CriInsertKB(ByVal lValue As Integer)
        On Error Resume Next

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        If Not CheckNumber(lValue) Then
            MsgBox("登録されている情報が違います。処理を中止します。")
            Exit Sub
        End If

        Dim sTargetSource = gsAppPath & "LpCri2018KB.mdb"
        If Not File.Exists(sTargetSource) Then
            MsgBox("変換元のデータベースが存在しません。")
            Exit Sub
        End If
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sTargetDir As String
        Dim i As Integer
        ' GetDirectories returns the full paths of the immediate subfolders of File\; each passes
        ' through AddYenMark before the file name is appended.
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If File.Exists(sTargetDir) Then
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
                If dbTarget.ExecuteScalarInteger("SELECT COUNT([ID]) FROM Cri_IndKB") = 0 Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                    CopyTable(dbSource, dbTarget, "Cri_IndKB")
                    CopyTable(dbSource, dbTarget, "Cri_IndRelation")
                    CopyTable(dbSource, dbTarget, "Cri_KB")
                    CopyTable(dbSource, dbTarget, "Cri_Relation")
                    CopyTable(dbSource, dbTarget, "Woody")
                    CopyTable(dbSource, dbTarget, "Woody_KB")
                    ' 地区名 is copied keyed by ID, the same ID that CopyCriPrice and
                    ' UpdateRoumuPrice use as the price slot number.
                    CopyTable(dbSource, dbTarget, "地区名", , "ID")
                End If

                dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
            End If
        Next i

        dbSource.ConnectionClose("")

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Applies UpdateRoumuPrice to each LpCri.mdb tagged ,労務更新 or ,メンテナンス and not yet tagged
    ''' ,労務更新H3104. The tag is written right after the update, so a later run skips that file.
    ''' </summary>
    Friend Sub Update2018CriH3104()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpCri2018H3104.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim bExist As Boolean
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            bExist = FindDBVersionComment(dbTarget, ",労務更新")
            If Not bExist Then bExist = FindDBVersionComment(dbTarget, ",メンテナンス")
            If bExist Then
                bExist = Not FindDBVersionComment(dbTarget, ",労務更新H3104")
                If bExist Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
                    UpdateRoumuPrice(dbSource, dbTarget)
                    LetDBVersionComment(dbTarget, ",労務更新H3104", True)
                End If
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpExp.mdb in every folder whose path lacks 29年 and whose version comment lacks
    ''' ,メンテナンスH3104A. Expenses is copied keyed by Big, Mdl and Sml, then both the version string
    ''' 2018,1,4 and the tag are written.
    ''' </summary>
    Friend Sub Update2018ExpH3104A()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpExp2018H3104A.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim bExist As Boolean
        For i = 0 To sDirectory.Length - 1
            ' InStr looks at the full path, so 29年 anywhere in it, parent folders included, skips
            ' the folder.
            If InStr(sDirectory(i), "29年") <> 0 Then Continue For

            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            bExist = Not FindDBVersionComment(dbTarget, ",メンテナンスH3104A")
            If bExist Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
                CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")
                LetDBVersionString(dbTarget, "2018,1,4")
                LetDBVersionComment(dbTarget, ",メンテナンスH3104A", True)
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Like Update2018ExpH3104A, but only for databases already tagged ,メンテナンス and not
    ''' ,メンテナンスH3104B. It also copies ExpOption, and it records only the tag, leaving the version
    ''' string as it was.
    ''' </summary>
    Friend Sub Update2018ExpH3104B()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpExp2018H3104B.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim bExist As Boolean
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            bExist = FindDBVersionComment(dbTarget, ",メンテナンス")
            If bExist Then
                bExist = Not FindDBVersionComment(dbTarget, ",メンテナンスH3104B")
                If bExist Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
                    CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")
                    CopyTable(dbSource, dbTarget, "ExpOption", , "Big,Mdl")
                    LetDBVersionComment(dbTarget, ",メンテナンスH3104B", True)
                End If
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Writes layout settings through PutXmlSettingCustomizeData, choosing the set of values by the
    ''' CdNo read from InstList.ini. A CdNo not listed in the cases changes nothing, and a missing
    ''' file ends the procedure. There is no version or marker guard, so each run writes the same
    ''' values again.
    ''' </summary>
    Friend Sub Update2018LandSettingH3104()
        On Error Resume Next

        Dim sTarget = ""
        Dim sKey = ""
        If GetCdNo(sTarget, sKey) = False Then Exit Sub

        ' Matching is on the exact CdNo text; several cases list two values that share one set of
        ' settings.
        Select Case sTarget
            Case "01180030"
                '-- 表紙日付の西暦表示
                PutXmlSettingCustomizeData("表紙", "日付元号表示", "西暦")
            Case "01180012", "01181004"
                '-- 表紙消費税表示含まず
                PutXmlSettingCustomizeData("表紙", "消費税表示", "True")
                PutXmlSettingCustomizeData("表紙", "消費税表示含まず", "消費税は、含まれておりません。")
                '-- 表紙日付の元号表示
                PutXmlSettingCustomizeData("表紙", "日付元号表示", "平　成")
            Case "01180086"
                '-- 表紙税込表示
                PutXmlSettingCustomizeData("表紙", "税込表示", "True")
                '-- 表紙金額表示有り
                PutXmlSettingCustomizeData("表紙", "金額表示", "True")
                PutXmlSettingCustomizeData("表紙", "金額表示1", "金 ;円也")
                PutXmlSettingCustomizeData("表紙", "金額表示2", "金 ;円也")
                PutXmlSettingCustomizeData("表紙", "金額表示3", "金 ;円也")
                PutXmlSettingCustomizeData("表紙", "金額表示4", "金 ;円也")
                PutXmlSettingCustomizeData("表紙", "金額表示5", "金 ;円也")
                PutXmlSettingCustomizeData("表紙", "金額表示6", "金 ;円也")
            Case "01180051", "01181010"
                '-- 表紙消費税表示有り
                PutXmlSettingCustomizeData("表紙", "消費税表示", "True")
                PutXmlSettingCustomizeData("表紙", "消費税表示1", "(消費税額 \ ; - )")
                PutXmlSettingCustomizeData("表紙", "消費税表示2", "(消費税額 \ ; - )")
                PutXmlSettingCustomizeData("表紙", "消費税表示3", "(消費税額 \ ; - )")
                PutXmlSettingCustomizeData("表紙", "消費税表示4", "(消費税額 \ ; - )")
                PutXmlSettingCustomizeData("表紙", "消費税表示5", "(消費税額 \ ; - )")
                PutXmlSettingCustomizeData("表紙", "消費税表示6", "(消費税額 \ ; - )")
            Case "02180010", "02181004"
                '-- 表紙金額表示有り
                PutXmlSettingCustomizeData("表紙", "金額表示", "True")
                PutXmlSettingCustomizeData("表紙", "金額表示1", "\ ; －")
                PutXmlSettingCustomizeData("表紙", "金額表示2", "\ ; －")
                PutXmlSettingCustomizeData("表紙", "金額表示3", "\ ; －")
                PutXmlSettingCustomizeData("表紙", "金額表示4", "\ ; －")
                PutXmlSettingCustomizeData("表紙", "金額表示5", "\ ; －")
                PutXmlSettingCustomizeData("表紙", "金額表示6", "\ ; －")
                '-- 表紙消費税表示有り
                PutXmlSettingCustomizeData("表紙", "消費税表示", True)
                PutXmlSettingCustomizeData("表紙", "消費税表示1", "(内消費税額 \ ; －)")
                PutXmlSettingCustomizeData("表紙", "消費税表示2", "(内消費税額 \ ; －)")
                PutXmlSettingCustomizeData("表紙", "消費税表示3", "(内消費税額 \ ; －)")
                PutXmlSettingCustomizeData("表紙", "消費税表示4", "(内消費税額 \ ; －)")
                PutXmlSettingCustomizeData("表紙", "消費税表示5", "(内消費税額 \ ; －)")
                PutXmlSettingCustomizeData("表紙", "消費税表示6", "(内消費税額 \ ; －)")
            Case "01180125"
                PutXmlSettingCustomizeData("Other", "NotUseXlsFilePath", "True")
            Case "02180004"
                '-- 表紙税込表示
                PutXmlSettingCustomizeData("表紙", "税込表示", "True")
            Case "01180074"
                '-- 表紙日付の西暦表示
                PutXmlSettingCustomizeData("表紙", "日付元号表示", "西暦")
            Case "02181007"
                '-- 表紙金額表示有り
                PutXmlSettingCustomizeData("表紙", "金額表示", "True")
                PutXmlSettingCustomizeData("表紙", "金額表示1", ";")
                PutXmlSettingCustomizeData("表紙", "金額表示2", ";")
                PutXmlSettingCustomizeData("表紙", "金額表示3", ";")
                PutXmlSettingCustomizeData("表紙", "金額表示4", ";")
                PutXmlSettingCustomizeData("表紙", "金額表示5", ";")
                PutXmlSettingCustomizeData("表紙", "金額表示6", ";")
            Case "01181030"
                '-- 表紙金額表示有り
                PutXmlSettingCustomizeData("表紙", "金額表示", "True")
                PutXmlSettingCustomizeData("表紙", "金額表示1", ";円也")
                PutXmlSettingCustomizeData("表紙", "金額表示2", ";円也")
                PutXmlSettingCustomizeData("表紙", "金額表示3", ";円也")
                PutXmlSettingCustomizeData("表紙", "金額表示4", ";円也")
                PutXmlSettingCustomizeData("表紙", "金額表示5", ";円也")
                PutXmlSettingCustomizeData("表紙", "金額表示6", ";円也")
                '-- 表紙消費税表示含まず
                PutXmlSettingCustomizeData("表紙", "消費税表示", "True")
                PutXmlSettingCustomizeData("表紙", "消費税表示含まず", "( 消費税別途 )")
            Case "02181008"
                '-- 代価表設定
                PutXmlSettingCustomizeData("代価表", "名称規格の下線不要", "True")
                '-- 明細書
                PutXmlSettingCustomizeData("明細書", "名称規格の下線不要", "True")
            Case "01180084", "01181018"
                '-- 表紙印刷物補正
                PutXmlSettingCustomizeData("表紙", "印刷物補正XY", "1.044")
                PutXmlSettingCustomizeData("表紙", "印刷物補正FONT", "1.02")
        End Select

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H31.9/1消費税"

    ''' <summary>
    ''' Updates LpExp.mdb in every folder at 2019,1,1. After the backup, a disaster-specific
    ''' Expenses copy is chosen from the folder's LpCri.mdb and a label is recorded with
    ''' LetDBVersionComment. Then the regular Expenses and ExpOption copies run for every folder
    ''' that passed the version check, followed by the version string.
    ''' </summary>
    Friend Sub Update2019ExpR0108()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpExp2019R0108.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)

                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
                ' Kumamoto is tested before Hiroshima, so a 地区名 naming both takes this branch.
                ' This branch deletes every Big=1 row before the _HisaiK copy; the Hiroshima
                ' branch deletes nothing.
                If CheckIsKumamoto(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    '-- 経費テーブルの修正
                    dbTarget.Execute("DELETE FROM Expenses WHERE Big=1")
                    CopyTable(dbSource, dbTarget, "Expenses_HisaiK,Expenses", , "Big,Mdl,Sml")
                    LetDBVersionComment(dbTarget, "201907_標準+被災熊本")
                ElseIf CheckIsHiroshima(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    '-- 経費テーブルの修正
                    CopyTable(dbSource, dbTarget, "Expenses_HisaiH,Expenses", , "Big,Mdl,Sml")
                    LetDBVersionComment(dbTarget, "201907_標準+被災広島")
                Else
                    LetDBVersionComment(dbTarget, "201907_標準")
                End If

                '-- 経費テーブルの修正
                CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")
                CopyTable(dbSource, dbTarget, "ExpOption", , "Big,Mdl")

                LetDBVersionString(dbTarget, "2019,1,1")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpVal.mdb in every folder at 2019,1,1 from a main source and a Hiroshima source.
    ''' Disaster variants are chosen from labels already present in the version comment, not from
    ''' LpCri. After the version string is written, folders whose LpCri names 広島 get a second pass
    ''' from the Hiroshima source and a label chosen by CheckIsDoboku.
    ''' </summary>
    Friend Sub Update2019ValR0108()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String
        Dim sDBVersion As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbSourceHi = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal2019R0108.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        sTargetSource = gsAppPath & "LpVal2019R0108_Hiroshima.mdb"
        ' Both sources are required: if the Hiroshima file is missing, the main source is closed
        ' and no folder is touched.
        If Not File.Exists(sTargetSource) Then dbSource.ConnectionClose("") : dbSource.ConnectionDispose() : Exit Sub
        dbSourceHi.ConnectionPath = sTargetSource : dbSourceHi.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                ' A comma is appended to the version comment so each label test matches whole
                ' labels. For a comment ending in 201907_造園+被災熊本, the text becomes …被災熊本, so the
                ' test for 201907_造園+被災, fails (被災 is followed by 熊本) and the 熊本 test matches.
                ' With none of the four labels, no explanation table is copied.
                sDBVersion = dbTarget.ExecuteScalarString("SELECT Comment FROM Version") & ","

                If InStr(sDBVersion, "201907_造園+被災,") > 0 Then
                    '-- 造園時の被災（説明書）
                    CopyTable(dbSource, dbTarget, "Val_IndExplain_Hisai,Val_IndExplain")
                ElseIf InStr(sDBVersion, "201907_土木+被災,") > 0 Then
                    '-- 土木時の被災（説明書）
                    CopyTable(dbSource, dbTarget, "Val_IndExplain_Hisai,Val_IndExplain")
                ElseIf InStr(sDBVersion, "201907_造園+被災熊本,") > 0 Then
                    '-- 造園時の被災（説明書）
                    CopyTable(dbSource, dbTarget, "Val_IndExplain_HisaiK,Val_IndExplain")
                ElseIf InStr(sDBVersion, "201907_土木+被災熊本,") > 0 Then
                    '-- 土木時の被災（説明書）
                    CopyTable(dbSource, dbTarget, "Val_IndExplain_HisaiK,Val_IndExplain")
                End If

                ' These six tables are copied from the main source keyed by Code, each bracketed
                ' by the Before and After calls for the same name.
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710")
                CopyTable(dbSource, dbTarget, "Val710", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710")

                HikitugiUserDataBefore(dbSource, dbTarget, "Val720")
                CopyTable(dbSource, dbTarget, "Val720", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720")

                HikitugiUserDataBefore(dbSource, dbTarget, "Val740")
                CopyTable(dbSource, dbTarget, "Val740", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val740")

                HikitugiUserDataBefore(dbSource, dbTarget, "Val750")
                CopyTable(dbSource, dbTarget, "Val750", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val750")

                HikitugiUserDataBefore(dbSource, dbTarget, "Val760")
                CopyTable(dbSource, dbTarget, "Val760", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val760")

                HikitugiUserDataBefore(dbSource, dbTarget, "Val870")
                CopyTable(dbSource, dbTarget, "Val870", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val870")

                ' The Val810_Ind variant follows the same four labels as the explanation table
                ' above; without a label, Val810_Ind is not copied.
                If InStr(sDBVersion, "201907_造園+被災,") > 0 Then
                    CopyTable(dbSource, dbTarget, "Val810_Ind_Hisai,Val810_Ind")
                ElseIf InStr(sDBVersion, "201907_土木+被災,") > 0 Then
                    CopyTable(dbSource, dbTarget, "Val810_Ind_Hisai,Val810_Ind")
                ElseIf InStr(sDBVersion, "201907_造園+被災熊本,") > 0 Then
                    CopyTable(dbSource, dbTarget, "Val810_Ind_HisaiK,Val810_Ind")
                ElseIf InStr(sDBVersion, "201907_土木+被災熊本,") > 0 Then
                    CopyTable(dbSource, dbTarget, "Val810_Ind_HisaiK,Val810_Ind")
                End If

                ' The version string is written before the Hiroshima pass, which has no guard of
                ' its own and runs only inside this gated block.
                LetDBVersionString(dbTarget, "2019,1,1")

                '-- 広島用はさみこみ
                If CheckIsHiroshima(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    CopyTable(dbSourceHi, dbTarget, "Val_IndExplain")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val700")
                    CopyTable(dbSourceHi, dbTarget, "Val700", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val700")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val710")
                    CopyTable(dbSourceHi, dbTarget, "Val710", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val710")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val720")
                    CopyTable(dbSourceHi, dbTarget, "Val720", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val720")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val740")
                    CopyTable(dbSourceHi, dbTarget, "Val740", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val740")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val750")
                    CopyTable(dbSourceHi, dbTarget, "Val750", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val750")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val760")
                    CopyTable(dbSourceHi, dbTarget, "Val760", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val760")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val770")
                    CopyTable(dbSourceHi, dbTarget, "Val770", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val770")

                    HikitugiUserDataBefore(dbSourceHi, dbTarget, "Val790")
                    CopyTable(dbSourceHi, dbTarget, "Val790", , "Code")
                    HikitugiUserDataAfter(dbSourceHi, dbTarget, "Val790")

                    '-- 項目
                    CopyTable(dbSourceHi, dbTarget, "Val700_Ind") '-- 700 労災保険料
                    CopyTable(dbSourceHi, dbTarget, "Val710_Ind") '-- 710 雇用保険料
                    CopyTable(dbSourceHi, dbTarget, "Val720_Ind") '-- 720 健康保険料
                    CopyTable(dbSourceHi, dbTarget, "Val800_Ind") ' 800 労働者派遣料
                    CopyTable(dbSourceHi, dbTarget, "Val810_Ind") ' 810 建設機械燃料
                    CopyTable(dbSourceHi, dbTarget, "Val890_Ind")

                    If CheckIsDoboku() Then
                        LetDBVersionComment(dbTarget, "201907_土木+被災広島")
                    Else
                        LetDBVersionComment(dbTarget, "201907_造園+被災広島")
                    End If
                End If
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        dbSourceHi.ConnectionClose("") : dbSourceHi.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates the shared LpSet.mdb at 2019,1,1 by copying Setting keyed by Name alone, unlike the
    ''' 2018 step, which keyed it by Type and Name.
    ''' </summary>
    Friend Sub Update2019SetR0108()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpSet2019R0108.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        sTargetDir = gsTargetPath & "File\LpSet.mdb"
        If Not File.Exists(sTargetDir) Then GoTo NEXT_isd
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        If Not CheckDBVersion(dbTarget, 2019, 1, 1) Then
            dbTarget.ConnectionClose("")
            MakeBackupFile(sTargetDir)
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            CopyTable(dbSource, dbTarget, "Setting", , "Name")
            LetDBVersionString(dbTarget, "2019,1,1")
        End If
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

NEXT_isd:
        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Copies SetOption keyed by ID into two shared databases with separate version checks:
    ''' LpSet.mdb at 2019,1,2 and LpSetMinPrice.mdb at 2019,1,1. A missing file skips only that
    ''' database.
    ''' </summary>
    Friend Sub Update2019SetR0109()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpSet2019R0109.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        sTargetDir = gsTargetPath & "File\LpSet.mdb"
        If File.Exists(sTargetDir) Then
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            If Not CheckDBVersion(dbTarget, 2019, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                CopyTable(dbSource, dbTarget, "SetOption", , "ID")
                LetDBVersionString(dbTarget, "2019,1,2")
            End If
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
        End If

        sTargetDir = gsTargetPath & "File\LpSetMinPrice.mdb"
        If File.Exists(sTargetDir) Then
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            If Not CheckDBVersion(dbTarget, 2019, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                CopyTable(dbSource, dbTarget, "SetOption", , "ID")
                LetDBVersionString(dbTarget, "2019,1,1")
            End If
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
        End If

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Copies Special_Package into every folder's LpVal.mdb at 2019,1,2, with no key list.
    ''' </summary>
    Friend Sub Update2019ValR0109()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal2019R0109.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                CopyTable(dbSource, dbTarget, "Special_Package")

                LetDBVersionString(dbTarget, "2019,1,2")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H31.10/25時点更新"

    ''' <summary>
    ''' Replaces the LpCri, LpExp and LpVal databases of File\2019年度 with the copies in gsAppPath,
    ''' then runs LpHikitugi.exe hidden, with the stamp and NoMessage as arguments. It runs only
    ''' when CheckNumberB accepts sValue and the marker LpUpdatedR0110.ini is absent from
    ''' gsTargetPath. The marker is copied in from gsAppPath at the end.
    ''' </summary>
    Friend Sub Update2019CopyCriValR0110(ByVal sValue As String)
        On Error Resume Next

        If Not CheckNumberB(sValue) Then
            MsgBox("登録されている情報が違います。処理を中止します。", MsgBoxStyle.OkOnly, "確認メッセージ")
            Exit Sub
        End If

        Dim sIniName As String = "LpUpdatedR0110.ini"
        If Not File.Exists(gsTargetPath & sIniName) Then
            Dim sOld As String
            Dim sTarget As String
            Dim sMDB As String
            Dim sSource As String
            Dim sDirectory As String
            ' The stamp is today's date as yyyyMMdd followed by 9999, and each replaced database
            ' is renamed to its name, the stamp and .old. A second run on the same day produces
            ' the same name, so an existing .old is deleted first.
            Dim sTemp As String = FormatDate(Now, "yyyyMMdd") & "9999"
            Dim i As Integer
            For i = 1 To 3
                sTarget = ThatsNull(Choose(i, "LpCri", "LpExp", "LpVal"))
                sMDB = sTarget & ".mdb"
                sSource = gsAppPath
                sDirectory = gsTargetPath & "File\2019年度\"
                ' A database is swapped only when both the gsAppPath copy and the folder copy
                ' exist; otherwise that name is left alone.
                If File.Exists(sSource & sMDB) AndAlso File.Exists(sDirectory & sMDB) Then
                    sOld = sTarget & sTemp & ".old"
                    If File.Exists(sDirectory & sOld) Then Kill(sDirectory & sOld)
                    ' If Rename fails, its error is swallowed and the original is still in place;
                    ' the Kill on the next line removes it so FileCopy can place the new file.
                    If File.Exists(sDirectory & sMDB) Then Rename(sDirectory & sMDB, sDirectory & sOld)
                    If File.Exists(sDirectory & sMDB) Then Kill(sDirectory & sMDB)
                    FileCopy(sSource & sMDB, sDirectory & sMDB)
                    gclsHandleDao.ChangeMdb(sDirectory & sMDB)
                End If
            Next i
            ' LpHikitugi.exe receives the same stamp used in the .old names.
            ExecuteFile(gsTargetPath & "LpHikitugi.exe", sTemp & " NoMessage", True, ProcessWindowStyle.Hidden)
            ' The marker is written only when every step went through, so a failed update runs again.
            If Err.Number = 0 Then FileCopy(gsAppPath & sIniName, gsTargetPath & sIniName)
        Else
            MsgBox("すでに2019年10月版で更新されています。", MsgBoxStyle.OkOnly, "確認メッセージ")
        End If

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpCri.mdb in every folder at 2019,1,2. ChangeCode and Cri are copied, CopyCriPrice
    ''' fills the price slots and positions new rows, and the deletion list Cri_Delete is applied
    ''' keyed by Code. Cri_Base and Cri_Base_Ind are copied only where 地区名 names 山梨.
    ''' </summary>
    Friend Sub Update2019CriR0111()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpCri2019R0111.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                CopyTable(dbSource, dbTarget, "ChangeCode")

                '-- 001 物価
                CopyTable(dbSource, dbTarget, "Cri", , "Code")
                ' Runs after CopyTable so new codes exist before their slots are filled and
                ' positioned, and before the deletion list is applied.
                CopyCriPrice(dbSource, dbTarget, "Cri")

                '-- 削除
                DeleteTable(dbSource, dbTarget, "Cri_Delete,Cri", , "Code")

                '-- 優先定価
                If CheckIsTargetPref(dbTarget, "山梨") Then
                    CopyTable(dbSource, dbTarget, "Cri_Base")
                    CopyTable(dbSource, dbTarget, "Cri_Base_Ind")
                End If

                LetDBVersionString(dbTarget, "2019,1,2")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Copies Expenses keyed by Big, Mdl and Sml into every folder's LpExp.mdb at 2019,1,2.
    ''' </summary>
    Friend Sub Update2019ExpR0111()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpExp2019R0111.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                '-- 経費テーブルの修正
                CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")

                LetDBVersionString(dbTarget, "2019,1,2")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpVal.mdb in every folder at 2019,1,4, with a four-way disaster option taken from
    ''' the folder's LpCri.mdb. Most table groups are bracketed by HikitugiUserDataBefore and After.
    ''' Groups with disaster variants pass a _Hisai, _HisaiK or _HisaiH name ahead of the regular
    ''' one.
    ''' </summary>
    Friend Sub Update2019ValR0111()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal2019R0111.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sMessage2 = DialogWait.Message2

        ' 0 is regular, 1 means 地区名 names 岩手, 宮城 or 福島, 2 means 熊本 and 3 means 広島. The tests run
        ' in that order, so the first match decides.
        Dim nDisasterOption As Integer

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 4) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                DialogWait.Message2 = sMessage2 & " 10%"

                '-- 被災地
                If CheckIsHisai3Ken(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 1
                ElseIf CheckIsKumamoto(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 2
                ElseIf CheckIsHiroshima(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 3
                Else
                    nDisasterOption = 0
                End If

                If Not CheckIsDoboku() Then
                    CopyTable(dbSource, dbTarget, "Book")
                Else
                    CopyTable(dbSource, dbTarget, "Book_D,Book")
                End If

                CopyTable(dbSource, dbTarget, "Special_Package")

                DialogWait.Message2 = sMessage2 & " 20%"

                '-- 特記
                CopyTable(dbSource, dbTarget, "SpeExe", , "Special")
                DeleteTable(dbSource, dbTarget, "SpeExe_Delete,SpeExe", , "Special")

                '-- 説明書
                CopyTable(dbSource, dbTarget, "Val_IndExplain", , "Code,SortOrder")

                DialogWait.Message2 = sMessage2 & " 30%"

                '-- 120
                HikitugiUserDataBefore(dbSource, dbTarget, "Val120")
                CopyTable(dbSource, dbTarget, "Val120", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val120")

                '-- 130 運転手（一般） (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val130")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val130")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val130_Ind")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val130")

                '-- 150 ガソリン-> (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val150")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val150s")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val150")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val150s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val150")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val150s")

                DialogWait.Message2 = sMessage2 & " 40%"

                '-- 400 処分費
                HikitugiUserDataBefore(dbSource, dbTarget, "Val400")
                '-- 本体・項目
                CopyTable(dbSource, dbTarget, "Val400")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val400")

                '-- 430 残場処理費
                HikitugiUserDataBefore(dbSource, dbTarget, "Val430")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val430s")
                '-- 本体・項目
                CopyTable(dbSource, dbTarget, "Val430")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val430s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val430")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val430s")

                '-- 450 その他係員
                HikitugiUserDataBefore(dbSource, dbTarget, "Val450")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val450")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val450")

                DialogWait.Message2 = sMessage2 & " 50%"

                '-- 600 運搬費
                HikitugiUserDataBefore(dbSource, dbTarget, "Val600")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val600s")
                '-- 本体・項目
                CopyTable(dbSource, dbTarget, "Val600")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val600_Ind")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val600s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val600")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val600s")

                DialogWait.Message2 = sMessage2 & " 60%"

                '-- 700 労災保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val700")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val700s")
                Select Case nDisasterOption
                    Case 0
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val700")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind")

                    Case 1
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val700_Hisai,Val700")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind_Hisai,Val700_Ind")

                    Case 2
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val700_HisaiK,Val700")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind_HisaiK,Val700_Ind")

                    Case 3
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val700_HisaiH,Val700")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind_HisaiH,Val700_Ind")
                End Select

                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val700s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val700")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val700s")

                '-- 710 雇用保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710s")
                Select Case nDisasterOption
                    Case 0
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind")

                    Case 1
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710_Hisai,Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind_Hisai,Val710_Ind")

                    Case 2
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710_HisaiK,Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind_HisaiK,Val710_Ind")

                    Case 3
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710_HisaiH,Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind_HisaiH,Val710_Ind")
                End Select

                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val710s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710s")

                DialogWait.Message2 = sMessage2 & " 70%"

                '-- 720 健康保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720s")
                Select Case nDisasterOption
                    Case 0
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind")

                    Case 1
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720_Hisai,Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind_Hisai,Val720_Ind")

                    Case 2
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720_HisaiK,Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind_HisaiK,Val720_Ind")

                    Case 3
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720_HisaiH,Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind_HisaiH,Val720_Ind")
                End Select

                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val720s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720s")

                '-- 740 年金保険料率
                HikitugiUserDataBefore(dbSource, dbTarget, "Val740")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val740s")

                '-- 本体
                CopyTable(dbSource, dbTarget, "Val740", , "Code")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val740_Ind")

                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val740_Ind_Hisai,Val740_Ind")

                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val740_Ind_HisaiK,Val740_Ind")

                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val740_Ind_HisaiH,Val740_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val740s", , "ValCode")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val740")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val740s")

                '-- 750 年金保険料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val750")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val750s")
                '-- 本体
                CopyTable(dbSource, dbTarget, "Val750", , "Code")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val750_Ind")

                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val750_Ind_Hisai,Val750_Ind")

                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val750_Ind_HisaiK,Val750_Ind")

                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val750_Ind_HisaiH,Val750_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val750s", , "ValCode")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val750")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val750s")

                '-- 760
                HikitugiUserDataBefore(dbSource, dbTarget, "Val760")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val760s")
                '-- 本体
                CopyTable(dbSource, dbTarget, "Val760", , "Code")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val760_Ind")

                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val760_Ind_Hisai,Val760_Ind")

                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val760_Ind_HisaiK,Val760_Ind")

                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val760_Ind_HisaiH,Val760_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val760s", , "ValCode")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val760")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val760s")

                '-- 770
                HikitugiUserDataBefore(dbSource, dbTarget, "Val770")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val770")
                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val770_Hisai,Val770")
                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val770_HisaiK,Val770")
                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val770_HisaiH,Val770")
                End Select
                HikitugiUserDataAfter(dbSource, dbTarget, "Val770")

                '-- 790 自動車運転者取得費 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val790")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790")
                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790_Hisai,Val790")
                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790_HisaiK,Val790")
                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790_HisaiH,Val790")
                End Select
                HikitugiUserDataAfter(dbSource, dbTarget, "Val790")

                DialogWait.Message2 = sMessage2 & " 80%"

                '-- 800 労働者派遣料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val800")
                CopyTable(dbSource, dbTarget, "Val800")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val800")
                '-- 項目
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val800_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val800_Ind_Hisai,Val800_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val800_Ind_HisaiK,Val800_Ind")
                    Case 3
                        CopyTable(dbSource, dbTarget, "Val800_Ind_HisaiH,Val800_Ind")
                End Select

                '-- 810 建設機械燃料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val810")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val810s")
                '-- 本体
                CopyTable(dbSource, dbTarget, "Val810")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val810s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val810")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val810s")

                '-- 820 建設機械運賃
                HikitugiUserDataBefore(dbSource, dbTarget, "Val820")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val820")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val820")

                '-- 830 消費税額表（L型H型等）(H17追加)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val830")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val830")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val830")

                '-- 850 市場単価等(H11追加)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val850")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val850")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val850")

                '-- 870
                HikitugiUserDataBefore(dbSource, dbTarget, "Val870")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val870")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val870")

                DialogWait.Message2 = sMessage2 & " 90%"

                '-- 890
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val890_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val890_Ind_Hisai,Val890_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val890_Ind_HisaiK,Val890_Ind")
                    Case 3
                        CopyTable(dbSource, dbTarget, "Val890_Ind_HisaiH,Val890_Ind")
                End Select

                LetDBVersionString(dbTarget, "2019,1,4")

            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H32.3/1時点更新"

    ''' <summary>
    ''' Same pattern as Update2018CriH3103 for the 2019年度 folder: the copied folder's existence is
    ''' the run-once guard. UpdateRoumuPrice and RoumuHosei are applied to its LpCri.mdb, and the
    ''' folder name is stored in LpSet.mdb and LpSetMinPrice.mdb. Only the ,労務更新R0203 tag is
    ''' written, which Update2019CriR0204 requires.
    ''' </summary>
    Friend Sub Update2019CriR0203()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        Dim sSourceFolder = gsTargetPath & "File\2019年度\"
        Dim sTargetFolder = gsTargetPath & "File\2019年度(令和2年3月労務更新)\"
        If Directory.Exists(sTargetFolder) Then Exit Sub
        MultiFileCopy(sSourceFolder & "*.*", sTargetFolder, True, False)

        sTargetSource = gsAppPath & "LpData2019R0203.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        sTargetDir = sTargetFolder & "\LpCri.mdb"
        If File.Exists(sTargetDir) Then
            '-- バックアップ作成
            MakeBackupFile(sTargetDir)
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            UpdateRoumuPrice(dbSource, dbTarget)
            '-- 労務補正
            CopyTable(dbSource, dbTarget, "RoumuHosei")
            LetDBVersionComment(dbTarget, ",労務更新R0203", True)
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
        End If
        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        sTargetDir = gsTargetPath & "File\LpSet.mdb"
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        dbTarget.Execute("UPDATE Environ SET SetName='2019年度(令和2年3月労務更新)' WHERE [ID]=110;")
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        sTargetDir = gsTargetPath & "File\LpSetMinPrice.mdb"
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        If dbTarget.ExecuteScalarInteger("SELECT COUNT(Type) FROM Setting WHERE [Type]=1 AND [Name]='制限価格DbPath2';") = 0 Then
            dbTarget.Execute("INSERT INTO Setting (Type,Name,StrValue) VALUES (1,'制限価格DbPath2','2019年度(令和2年3月労務更新)')")
        Else
            dbTarget.Execute("UPDATE Setting SET StrValue='2019年度(令和2年3月労務更新)' WHERE [Type]=1 AND [Name]='制限価格DbPath2';")
        End If
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpVal.mdb in every folder at 2019,1,5, mostly through deletion lists and the
    ''' disaster variants of Val700_Ind and Val800_Ind. Only Val870 is bracketed by the Before and
    ''' After calls.
    ''' </summary>
    Friend Sub Update2019ValR0203()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal2019R0203.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sMessage2 = DialogWait.Message2

        Dim nDisasterOption As Integer

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2019, 1, 5) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                DialogWait.Message2 = sMessage2 & " 10%"

                '-- 被災地
                If CheckIsHisai3Ken(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 1
                ElseIf CheckIsKumamoto(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 2
                ElseIf CheckIsHiroshima(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 3
                Else
                    nDisasterOption = 0
                End If

                DialogWait.Message2 = sMessage2 & " 20%"

                '-- 特記
                CopyTable(dbSource, dbTarget, "SpeExe", , "Special")
                DeleteTable(dbSource, dbTarget, "SpeExe_Delete,SpeExe", , "Special")

                '-- 700 労災保険料
                '-- 削除
                DeleteTable(dbSource, dbTarget, "Val700_Delete,Val700", , "Code")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind")

                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind_Hisai,Val700_Ind")

                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind_HisaiK,Val700_Ind")

                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val700_Ind_HisaiH,Val700_Ind")
                End Select
                '-- 歩掛り
                DeleteTable(dbSource, dbTarget, "Val700s_Delete,Val700s", , "ValCode")

                DialogWait.Message2 = sMessage2 & " 40%"

                '-- 8xx
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val800_Ind")
                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val800_Ind_Hisai,Val800_Ind")
                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val800_Ind_HisaiK,Val800_Ind")
                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val800_Ind_HisaiH,Val800_Ind")
                End Select

                DialogWait.Message2 = sMessage2 & " 60%"

                '-- 850
                '-- 項目
                DeleteTable(dbSource, dbTarget, "Val850_Delete,Val850", , "Code")
                CopyTable(dbSource, dbTarget, "Val850_Ind")
                '-- 歩掛り
                DeleteTable(dbSource, dbTarget, "Val850s_Delete,Val850s", , "ValCode")

                DialogWait.Message2 = sMessage2 & " 80%"

                '-- 870
                HikitugiUserDataBefore(dbSource, dbTarget, "Val870")
                CopyTable(dbSource, dbTarget, "Val870", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val870")

                DialogWait.Message2 = sMessage2 & " 90%"

                LetDBVersionString(dbTarget, "2019,1,5")

            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H32.4/1時点更新"

    ''' <summary>
    ''' Applies UpdateRoumuPrice to each LpCri.mdb tagged ,労務更新R0203 and not yet ,労務更新R0204, then
    ''' writes the R0204 tag. So only databases from the R0203 copy step are touched, and a later
    ''' run skips them.
    ''' </summary>
    Friend Sub Update2019CriR0204()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpCri2019R0204.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim bExist As Boolean
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            bExist = FindDBVersionComment(dbTarget, ",労務更新R0203")
            If bExist Then
                bExist = Not FindDBVersionComment(dbTarget, ",労務更新R0204")
                If bExist Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
                    UpdateRoumuPrice(dbSource, dbTarget)
                    LetDBVersionComment(dbTarget, ",労務更新R0204", True)
                End If
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H32.8/1時点更新"

    ''' <summary>
    ''' Updates LpCri.mdb in every folder at 2020,1,1: the Cri copy, CopyCriPrice and the deletion
    ''' list, then Cri_PackageStand keyed by PStandCode.
    ''' </summary>
    Friend Sub Update2020CriR0208()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpCri2020R0208.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2020, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                '-- 物価
                CopyTable(dbSource, dbTarget, "Cri", , "Code")
                CopyCriPrice(dbSource, dbTarget, "Cri")

                '-- 削除
                DeleteTable(dbSource, dbTarget, "Cri_Delete,Cri", , "Code")

                '-- パッケージ規格
                CopyTable(dbSource, dbTarget, "Cri_PackageStand", , "PStandCode")

                LetDBVersionString(dbTarget, "2020,1,1")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Rewrites one tooltip text in the shared LpSet.mdb at 2020,1,1, in the Setting row with Type
    ''' 1 and Name 単価検査.経費控除Tip.14. No source database is used.
    ''' </summary>
    Friend Sub Update2020SetR0210()
        On Error Resume Next

        Dim sTargetDir As String = gsTargetPath & "File\LpSet.mdb"
        If File.Exists(sTargetDir) Then
            Dim dbTarget = New ClassHandleDatabase
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            If Not CheckDBVersion(dbTarget, 2020, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                Dim sComment As String = "工場製作原価（鋼橋門扉等工場原価）" & vbCrLf & vbCrLf & _
                    "単価の中に製作に要する経費が含まれているので、" & vbCrLf & _
                    "共通仮設費率と現場管理費率の対象外となります。" & vbCrLf & vbCrLf & _
                    "＜経費対象＞" & vbCrLf & _
                    "　共通仮設費　×" & vbCrLf & _
                    "　現場管理費　×" & vbCrLf & _
                    "　一般管理費　○" & vbCrLf & vbCrLf & _
                    "＜選択する単価の種類＞" & vbCrLf & _
                    "　鋼桁、門扉等の工場製作に係る費用のうちの工場原価" & vbCrLf & _
                    "　大型標識柱〔オーバーハング式（Ｆ型、Ｔ型、逆Ｌ型、ＷＦ型）、オーバーヘッド式〕、しゃ音壁支柱、" & _
                    "鋼製砂防堰堤（鋼管フレーム型、バットレス型）、鋼橋製作工の支承や排水装置等の材料費（製作費を含む。）"
                ' The text goes straight into a SQL literal. It contains no single quote, and any
                ' edit that adds one must double it. The statement only updates: when the row is
                ' absent nothing is written, yet the version string is still set.
                dbTarget.Execute("UPDATE Setting SET StrValue='" & sComment & "' WHERE [Type]=1 AND [Name]='単価検査.経費控除Tip.14'")

                LetDBVersionString(dbTarget, "2020,1,1")
            End If
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
        End If

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Same kind of step for every folder's LpExp.mdb at 2020,1,1: the 経費ToolTip of the Expenses
    ''' row with Big 1, Mdl 2 and Sml 15 is replaced by the fixed text below. That text likewise
    ''' goes into a SQL literal and must not contain an undoubled single quote.
    ''' </summary>
    Friend Sub Update2020ExpR0210()
        On Error Resume Next

        Dim sTargetDir As String
        Dim dbTarget = New ClassHandleDatabase
        Dim i As Integer
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            If Not CheckDBVersion(dbTarget, 2020, 1, 1) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                Dim sComment As String = "トンネルに関する工事にあって、次に掲げる工事" & vbCrLf & _
                    "1．トンネル工事" & vbCrLf & _
                    "2．施工方法がシールド工法又は作業員が内部で作業する推進工法による工事" & vbCrLf & _
                    "ただし、本体工を完成後別件で照明設備、舗装、側溝等を発注する場合、又は供用開始後の照明設備、" & _
                    "吹付け、舗装、修繕工事等は除く"
                dbTarget.Execute("UPDATE Expenses SET [経費ToolTip]='" & sComment & "' WHERE Big=1 AND Mdl=2 AND Sml=15")

                LetDBVersionString(dbTarget, "2020,1,1")
            End If
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " H32.10/1時点更新"

    ''' <summary>
    ''' The 2020 counterpart of Update2019CopyCriValR0110, for File\2020年度: it swaps LpCri and LpVal
    ''' only and uses the marker LpUpdatedR0210.ini. Before anything is renamed, both files must
    ''' pass CheckFileAccess. Update2020CriR0303B requires this marker for the CdNo values it lists.
    ''' </summary>
    Friend Sub Update2020CopyCriValR0210(ByVal sValue As String)
        On Error Resume Next

        If Not CheckNumberB(sValue) Then
            MsgBox("登録されている情報が違います。処理を中止します。", MsgBoxStyle.OkOnly, "確認メッセージ")
            Exit Sub
        End If

        Dim sIniName As String = "LpUpdatedR0210.ini"
        If Not File.Exists(gsTargetPath & sIniName) Then
            Dim sOld As String
            Dim sTarget As String
            Dim sMDB As String
            Dim sSource As String
            Dim sDirectory As String
            Dim sTemp As String = FormatDate(Now, "yyyyMMdd") & "9999"
            Dim i As Integer

            sSource = gsAppPath
            sDirectory = gsTargetPath & "File\2020年度\"
            Dim bExit As Boolean
            ' Each OK restarts the check from LpCri, and the loop ends only after a pass in which
            ' both files pass. Cancel leaves without renaming, copying or writing the marker.
            Do
                bExit = False
                For i = 1 To 2
                    sMDB = ThatsNull(Choose(i, "LpCri", "LpVal")) & ".mdb"
                    If Not CheckFileAccess(sDirectory & sMDB) Then
                        bExit = True
                        If MsgBox("更新対象のファイルが使用中です。（" & sMDB & "）" & vbCrLf & _
                                  "関連ソフトを終了してから「OK」ボタンをクリックして再実行してください。" & vbCrLf & vbCrLf & _
                                  "アップデート処理を中止する場合は「キャンセル」ボタンをクリックします。", MsgBoxStyle.OkCancel, gsAppTitle) = MsgBoxResult.Cancel Then
                            Exit Sub
                        End If
                        Exit For
                    End If
                Next i

            Loop While bExit

            For i = 1 To 2
                sTarget = ThatsNull(Choose(i, "LpCri", "LpVal"))
                sMDB = sTarget & ".mdb"
                If File.Exists(sSource & sMDB) AndAlso File.Exists(sDirectory & sMDB) Then
                    sOld = sTarget & sTemp & ".old"
                    If File.Exists(sDirectory & sOld) Then Kill(sDirectory & sOld)
                    If File.Exists(sDirectory & sMDB) Then Rename(sDirectory & sMDB, sDirectory & sOld)
                    If File.Exists(sDirectory & sMDB) Then Kill(sDirectory & sMDB)
                    FileCopy(sSource & sMDB, sDirectory & sMDB)
                    gclsHandleDao.ChangeMdb(sDirectory & sMDB)
                End If
            Next i
            ExecuteFile(gsTargetPath & "LpHikitugi.exe", sTemp & " NoMessage", True, ProcessWindowStyle.Hidden)
            ' The marker is written only when every step went through, so a failed update runs again.
            If Err.Number = 0 Then FileCopy(gsAppPath & sIniName, gsTargetPath & sIniName)
        Else
            MsgBox("すでに2020年10月版は適用されています。", MsgBoxStyle.OkOnly, "確認メッセージ")
        End If

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpCri.mdb in every folder at 2020,1,2. It runs the Cri copy, CopyCriPrice and the
    ''' deletion list, then rebuilds a block of Cri_Ind rows through Update2020CriR0211CopyCriInd.
    ''' The relation tables are copied only where Cri_KB has rows.
    ''' </summary>
    Friend Sub Update2020CriR0211()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpCri2020R0211.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2020, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                '-- 物価
                CopyTable(dbSource, dbTarget, "Cri", , "Code")
                CopyCriPrice(dbSource, dbTarget, "Cri")

                '-- 削除
                DeleteTable(dbSource, dbTarget, "Cri_Delete,Cri", , "Code")

                '-- 仮設資材賃貸料金
                Update2020CriR0211CopyCriInd(dbSource, dbTarget)

                '-- 建設物価
                If CheckIsKensetsubukka(dbTarget) Then
                    CopyTable(dbSource, dbTarget, "Cri_IndRelation", , "CodeS,CodeK")
                    CopyTable(dbSource, dbTarget, "Cri_Relation", , "CodeS,CodeK")
                End If

                LetDBVersionString(dbTarget, "2020,1,2")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Rebuilds the block of Cri_Ind rows that starts at the row whose MdlIndex is 仮設資材賃貸料金. With
    ''' that ID n, rows n to n+98 are deleted and the source Cri_Ind rows are inserted in ID order
    ''' at n, n+1 and so on. For n = 500 the delete covers 500 to 598 and the third source row gets
    ''' ID 502. A lookup result of 0 or less changes nothing. This helper has no error handler: an
    ''' error returns to Update2020CriR0211, which resumes after the call, so rows not yet inserted
    ''' are left out.
    ''' </summary>
    Private Sub Update2020CriR0211CopyCriInd(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase)
        Dim nTargetInd = dbTarget.ExecuteScalarInteger("SELECT [ID] FROM Cri_Ind WHERE MdlIndex='仮設資材賃貸料金'")
        If nTargetInd > 0 Then
            dbTarget.Execute("DELETE FROM Cri_Ind WHERE [ID]>=" & nTargetInd.ToString & " AND [ID]<" & (nTargetInd + 99).ToString & ";")
            Using dtSource = dbSource.DataTable("SELECT * FROM Cri_Ind ORDER BY [ID];")
                For i = 0 To dtSource.Rows.Count - 1
                    dbTarget.AddNew("Cri_Ind")
                    dbTarget.AddData("Id", nTargetInd + i)
                    dbTarget.AddData("StrtCode", dtSource.Rows(i)("StrtCode"))
                    dbTarget.AddData("EndCode", dtSource.Rows(i)("EndCode"))
                    ' MdlIndex is written only when non-empty, so for source rows without one,
                    ' that column is left unset in the new row.
                    If ThatsNull(dtSource.Rows(i)("MdlIndex")) <> "" Then dbTarget.AddData("MdlIndex", dtSource.Rows(i)("MdlIndex"))
                    dbTarget.AddData("SmlIndex", dtSource.Rows(i)("SmlIndex"))
                    dbTarget.AddUpdate()
                Next i
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Copies Expenses keyed by Big, Mdl and Sml into every folder's LpExp.mdb at 2020,1,2.
    ''' </summary>
    Friend Sub Update2020ExpR0211()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpExp2020R0211.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2020, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                '-- 経費テーブルの修正
                CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")

                LetDBVersionString(dbTarget, "2020,1,2")
            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates LpVal.mdb in every folder at 2020,1,2, using the four-way disaster option and the
    ''' Book choice from CheckIsDoboku. Two probes run on the open LpVal: CheckIsSizuoka adds the
    ''' Val120s_Shizuoka copy and CheckIsKoube adds the Val140_Ind_Kobe copy.
    ''' </summary>
    Friend Sub Update2020ValR0211()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal2020R0211.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sMessage2 = DialogWait.Message2

        Dim nDisasterOption As Integer

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2020, 1, 2) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                DialogWait.Message2 = sMessage2 & " 10%"

                '-- 被災地
                If CheckIsHisai3Ken(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 1
                ElseIf CheckIsKumamoto(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 2
                ElseIf CheckIsHiroshima(AddYenMark(sDirectory(i)) & "LpCri.mdb") Then
                    nDisasterOption = 3
                Else
                    nDisasterOption = 0
                End If

                If Not CheckIsDoboku() Then
                    CopyTable(dbSource, dbTarget, "Book")
                Else
                    CopyTable(dbSource, dbTarget, "Book_D,Book")
                End If

                CopyTable(dbSource, dbTarget, "Special_Package", , "SpecialCode")

                DialogWait.Message2 = sMessage2 & " 20%"

                '-- 特記
                CopyTable(dbSource, dbTarget, "SpeExe", , "Special")
                DeleteTable(dbSource, dbTarget, "SpeExe_Delete,SpeExe", , "Special")

                '-- 説明書
                '-- コピー元に被災デザインが無ければ通常のコピー
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val_IndExplain")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val_IndExplain_Hisai,Val_IndExplain")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val_IndExplain_HisaiK,Val_IndExplain")
                    Case 3
                        CopyTable(dbSource, dbTarget, "Val_IndExplain_HisaiH,Val_IndExplain")
                End Select

                DialogWait.Message2 = sMessage2 & " 30%"

                '-- 120
                HikitugiUserDataBefore(dbSource, dbTarget, "Val120")
                CopyTable(dbSource, dbTarget, "Val120", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val120")

                '-- 調整 H33
                If CheckIsSizuoka(dbTarget) Then
                    '-- 項目H33
                    CopyTable(dbSource, dbTarget, "Val120s_Shizuoka,Val120s", , "ValCode")
                End If

                '-- 項目 H33
                If CheckIsKoube(dbTarget) Then CopyTable(dbSource, dbTarget, "Val140_Ind_Kobe,Val140_Ind")

                '-- 150
                '-- 本体
                CopyTable(dbSource, dbTarget, "Val150", , "Code")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val150s", , "ValCode")

                DialogWait.Message2 = sMessage2 & " 40%"

                '-- 200
                '-- 本体
                HikitugiUserDataBefore(dbSource, dbTarget, "Val200")
                CopyTable(dbSource, dbTarget, "Val200")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val200_Ind")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val200")

                '-- 450 その他係員
                HikitugiUserDataBefore(dbSource, dbTarget, "Val450")
                '-- 調整
                CopyTable(dbSource, dbTarget, "Val450")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val450")

                DialogWait.Message2 = sMessage2 & " 50%"

                '-- 600 運搬費
                HikitugiUserDataBefore(dbSource, dbTarget, "Val600")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val600s")
                '-- 本体・項目
                CopyTable(dbSource, dbTarget, "Val600")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val600_Ind")
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val600s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val600")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val600s")

                DialogWait.Message2 = sMessage2 & " 60%"

                '-- 710 雇用保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710s")
                Select Case nDisasterOption
                    Case 0
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind")

                    Case 1
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710_Hisai,Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind_Hisai,Val710_Ind")

                    Case 2
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710_HisaiK,Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind_HisaiK,Val710_Ind")

                    Case 3
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val710_HisaiH,Val710")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val710_Ind_HisaiH,Val710_Ind")
                End Select

                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val710s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710s")

                DialogWait.Message2 = sMessage2 & " 70%"

                '-- 720 健康保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720s")
                Select Case nDisasterOption
                    Case 0
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind")

                    Case 1
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720_Hisai,Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind_Hisai,Val720_Ind")

                    Case 2
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720_HisaiK,Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind_HisaiK,Val720_Ind")

                    Case 3
                        '-- 調整
                        CopyTable(dbSource, dbTarget, "Val720_HisaiH,Val720")
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val720_Ind_HisaiH,Val720_Ind")
                End Select

                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val720s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720s")

                '-- 790 自動車運転者取得費 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val790")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790")
                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790_Hisai,Val790")
                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790_HisaiK,Val790")
                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val790_HisaiH,Val790")
                End Select
                CopyTable(dbSource, dbTarget, "Val790_Ind")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val790")

                DialogWait.Message2 = sMessage2 & " 80%"

                '-- 800 労働者派遣料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val800")
                CopyTable(dbSource, dbTarget, "Val800")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val800")

                '-- 810 建設機械燃料 (Book に統合)
                HikitugiUserDataBefore(dbSource, dbTarget, "Val810")
                HikitugiUserDataBefore(dbSource, dbTarget, "Val810s")
                '-- 本体
                CopyTable(dbSource, dbTarget, "Val810")
                Select Case nDisasterOption
                    Case 0
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val810_Ind")
                    Case 1
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val810_Ind_Hisai,Val810_Ind")
                    Case 2
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val810_Ind_HisaiK,Val810_Ind")
                    Case 3
                        '-- 項目
                        CopyTable(dbSource, dbTarget, "Val810_Ind_HisaiH,Val810_Ind")
                End Select
                '-- 歩掛り
                CopyTable(dbSource, dbTarget, "Val810s")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val810")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val810s")

                '-- 820 建設機械運賃
                HikitugiUserDataBefore(dbSource, dbTarget, "Val820")
                '-- 項目
                CopyTable(dbSource, dbTarget, "Val820")
                CopyTable(dbSource, dbTarget, "Val820_Ind")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val820")

                DialogWait.Message2 = sMessage2 & " 90%"

                '-- 890
                Select Case nDisasterOption
                    Case 0
                        CopyTable(dbSource, dbTarget, "Val890_Ind")
                    Case 1
                        CopyTable(dbSource, dbTarget, "Val890_Ind_Hisai,Val890_Ind")
                    Case 2
                        CopyTable(dbSource, dbTarget, "Val890_Ind_HisaiK,Val890_Ind")
                    Case 3
                        CopyTable(dbSource, dbTarget, "Val890_Ind_HisaiH,Val890_Ind")
                End Select

                LetDBVersionString(dbTarget, "2020,1,2")

            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " R2.3/1労務単価追加修正（労務単価）"

    ''' <summary>
    ''' Copies Val710 and Val720 keyed by Code into every folder's LpVal.mdb at 2020,1,3, each
    ''' bracketed by the Before and After calls.
    ''' </summary>
    Friend Sub Update2020ValR0301()
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        sTargetSource = gsAppPath & "LpVal2020R0301.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim sMessage2 = DialogWait.Message2

        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        Dim i As Integer
        Dim nCount As Integer
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpVal.mdb"
            If Not File.Exists(sTargetDir) Then Continue For

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

            If Not CheckDBVersion(dbTarget, 2020, 1, 3) Then
                dbTarget.ConnectionClose("")
                MakeBackupFile(sTargetDir)
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                ' nCount counts databases actually updated, not folders visited. From the second
                ' one on, the count is shown after the saved base message, as in "… 2ファイル目".
                nCount += 1
                If nCount > 1 Then
                    DialogWait.Message2 = sMessage2 & " " & nCount.ToString & "ファイル目"
                End If

                '-- 710 雇用保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val710")
                CopyTable(dbSource, dbTarget, "Val710", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val710")

                '-- 720 健康保険料
                HikitugiUserDataBefore(dbSource, dbTarget, "Val720")
                CopyTable(dbSource, dbTarget, "Val720", , "Code")
                HikitugiUserDataAfter(dbSource, dbTarget, "Val720")

                LetDBVersionString(dbTarget, "2020,1,3")

            End If

            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        Next i

        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Updates only cStand of Cri in every folder's LpCri.mdb at 2020,1,3, through
    ''' UpdateCriCopyStandOnly; prices and other columns are left as they are.
    ''' </summary>
    Friend Sub Update2020CriR0302()
        On Error Resume Next

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase
        Dim sTargetSource = gsAppPath & "LpCri2020R0302.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sTargetDir As String
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If File.Exists(sTargetDir) Then
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                If Not CheckDBVersion(dbTarget, 2020, 1, 3) Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                    '-- 規格更新
                    UpdateCriCopyStandOnly(dbSource, dbTarget)

                    LetDBVersionString(dbTarget, "2020,1,3")
                End If

                dbTarget.ConnectionClose("")
                dbTarget.ConnectionDispose()
            End If
        Next i

        dbSource.ConnectionClose("")
        dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' For each Cri_cStand row of the source, sets cStand of the target Cri row with the same Code.
    ''' Rows with an empty Code are skipped and quotes are doubled. A code absent from the target
    ''' matches nothing, and target rows not listed keep their cStand. There is one UPDATE per row,
    ''' so a failing row does not stop the rest.
    ''' </summary>
    Friend Sub UpdateCriCopyStandOnly(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase)
        On Error Resume Next

        Using dtSource As DataTable = dbSource.DataTable("SELECT * FROM Cri_cStand;")
            For i = 0 To dtSource.Rows.Count - 1
                Dim sCode = ThatsNull(dtSource.Rows(i)("Code"))
                Dim sStand = ThatsNull(dtSource.Rows(i)("cStand"))
                If sCode.Length > 0 Then dbTarget.Execute("UPDATE Cri SET cStand='" & Replace(sStand, "'", "''") & "' WHERE Code='" & Replace(sCode, "'", "''") & "';")
            Next i
        End Using

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Copies 2020年度 into the 令和3年3月労務更新 folder, applies UpdateRoumuPrice and RoumuHosei to its
    ''' LpCri.mdb, tags it, and stores the folder name in LpSet.mdb and LpSetMinPrice.mdb. nVersion
    ''' controls reruns on an existing folder and whether the B tag is also written.
    ''' </summary>
    Friend Sub Update2020CriR0303(ByVal nVersion As Integer)
        On Error Resume Next

        Dim sTargetSource As String
        Dim sTargetDir As String

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        Dim sSourceFolder = gsTargetPath & "File\2020年度\"
        Dim sTargetFolder = gsTargetPath & "File\2020年度(令和3年3月労務更新)\"
        sTargetDir = sTargetFolder & "\LpCri.mdb"

        ' With the folder present, nVersion 0 ends here; otherwise the work is skipped only when
        ' the copy carries both ,労務更新R0303 and ,労務更新R0303B. In the remaining cases the folder is
        ' not copied again, and the labor update is applied to the existing copy.
        If Directory.Exists(sTargetFolder) Then
            If nVersion = 0 Then Exit Sub

            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            Dim sDBVersion As String = dbTarget.ExecuteScalarString("SELECT Comment FROM Version") & ","
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

            ' Tags are written with a leading comma and a comma is appended here, so ",労務更新R0303,"
            ' matches only that whole tag. It is not satisfied by ",労務更新R0303B,", where B follows
            ' the tag text.
            If sDBVersion.IndexOf(",労務更新R0303,") > -1 AndAlso sDBVersion.IndexOf(",労務更新R0303B,") > -1 Then
                Exit Sub
            End If
        Else
            ' Only this folder copy passes the extra ".old" argument to MultiFileCopy; the earlier
            ' folder copies in this module omit it.
            MultiFileCopy(sSourceFolder & "*.*", sTargetFolder, True, False, ".old")
        End If

        sTargetSource = gsAppPath & "LpData2020R0303.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        If File.Exists(sTargetDir) Then
            '-- バックアップ作成
            MakeBackupFile(sTargetDir)
            dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
            UpdateRoumuPrice(dbSource, dbTarget)
            '-- 労務補正
            CopyTable(dbSource, dbTarget, "RoumuHosei")
            LetDBVersionComment(dbTarget, ",労務更新R0303", True)
            ' nVersion 1 also writes the B tag, so Update2020CriR0303B will not process this copy,
            ' and a later call with nVersion 1 stops at the check above.
            If nVersion = 1 Then LetDBVersionComment(dbTarget, ",労務更新R0303B", True)
            dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()
        End If
        dbSource.ConnectionClose("") : dbSource.ConnectionDispose()

        sTargetDir = gsTargetPath & "File\LpSet.mdb"
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        dbTarget.Execute("UPDATE Environ Set SetName='2020年度(令和3年3月労務更新)' WHERE [ID]=110;")
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        sTargetDir = gsTargetPath & "File\LpSetMinPrice.mdb"
        dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")
        If dbTarget.ExecuteScalarInteger("SELECT COUNT(Type) FROM Setting WHERE [Type]=1 AND [Name]='制限価格DbPath2';") = 0 Then
            dbTarget.Execute("INSERT INTO Setting (Type,Name,StrValue) VALUES (1,'制限価格DbPath2','2020年度(令和3年3月労務更新)')")
        Else
            dbTarget.Execute("UPDATE Setting SET StrValue='2020年度(令和3年3月労務更新)' WHERE [Type]=1 AND [Name]='制限価格DbPath2';")
        End If
        dbTarget.ConnectionClose("") : dbTarget.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Applies UpdateRoumuPrice from LpCri2020R0303B.mdb to each LpCri.mdb tagged ,労務更新R0303 and
    ''' not ,労務更新R0303B, then tags it. For CdNo values in the list below, the marker
    ''' LpUpdatedR0210.ini must be present, or the procedure stops without changes. A missing
    ''' InstList.ini or an empty value also stops it.
    ''' </summary>
    Friend Sub Update2020CriR0303B()
        On Error Resume Next

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase

        Dim sTarget = ""
        Dim sKey = ""
        ' A comma-bounded list of CdNo values. Searching for "," & CdNo & "," matches whole
        ' entries only, so a CdNo that is a prefix of a listed value does not match.
        Dim sPlentyStand As String = ",01200004,01200005,01200008,01200011,01200018,01200030,01200031,01200044,01200055,01200057,01200058,01200063,01200064,01200066,01200073,01200081,01200084,01200089,01200090,01200091,01200093,01200100,01200101,01200103,01200105,01200109,02200001,02200002,02200006,02200010,02200017,02200021,02200023,02200028,"
        If GetCdNo(sTarget, sKey) = False Then Exit Sub
        If sTarget = "" Or sKey = "" Then Exit Sub
        If sPlentyStand.IndexOf("," & sTarget & ",") > -1 Then
            '-- 対象の県の場合
            If Not File.Exists(gsTargetPath & "LpUpdatedR0210.ini") Then
                '-- 中止
                Exit Sub
            End If
        End If

        Dim sTargetSource As String
        Dim sTargetDir As String
        sTargetSource = gsAppPath & "LpCri2020R0303B.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpCri.mdb"
            If File.Exists(sTargetDir) Then
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                ' The same comma-bounded tag test as in Update2020CriR0303 selects copies that
                ' have the R0303 tag but not yet the B tag.
                Dim sDBVersion As String = dbTarget.ExecuteScalarString("SELECT Comment FROM Version") & ","
                If sDBVersion.IndexOf(",労務更新R0303,") > -1 AndAlso sDBVersion.IndexOf(",労務更新R0303B,") = -1 Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                    '-- 労務更新
                    UpdateRoumuPrice(dbSource, dbTarget)
                    LetDBVersionComment(dbTarget, ",労務更新R0303B", True)

                End If

                dbTarget.ConnectionClose("")
                dbTarget.ConnectionDispose()
            End If
        Next i

        dbSource.ConnectionClose("")
        dbSource.ConnectionDispose()

        ' The marker LpUpdatedR0303R2.ini is copied after the loop whenever the source database
        ' existed, however many folders were updated.
        FileCopy(gsAppPath & "LpUpdatedR0303R2.ini", gsTargetPath & "LpUpdatedR0303R2.ini")

        If Err.Number Then Err.Clear()
    End Sub

#End Region

#Region " R3.4時点更新"

    ''' <summary>
    ''' Updates LpExp.mdb in each folder tagged ,メンテナンスR0304 and not yet ,メンテナンスR0304B. Expenses and
    ''' ExpOption are copied, the B tag is written, and LpSijyouHolidayHosei.xml in gsTargetPath is
    ''' replaced by the gsAppPath copy.
    ''' </summary>
    Friend Sub Update2020ExpR0304B()
        On Error Resume Next

        Dim dbSource = New ClassHandleDatabase
        Dim dbTarget = New ClassHandleDatabase
        Dim sTargetSource = gsAppPath & "LpExp2020R0304B.mdb"
        If Not File.Exists(sTargetSource) Then Exit Sub
        dbSource.ConnectionPath = sTargetSource : dbSource.ConnectionOpen("")

        Dim i As Integer
        Dim sTargetDir As String
        Dim sDirectory() = Directory.GetDirectories(gsTargetPath & "File\")
        For i = 0 To sDirectory.Length - 1
            sTargetDir = AddYenMark(sDirectory(i)) & "LpExp.mdb"
            If File.Exists(sTargetDir) Then
                dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                Dim sDBVersion As String = dbTarget.ExecuteScalarString("SELECT Comment FROM Version") & ","
                ' The comma-bounded tag test requires the R0304 tag and the absence of the B tag,
                ' so each database is handled once and only after the R0304 step.
                If sDBVersion.IndexOf(",メンテナンスR0304,") > -1 AndAlso sDBVersion.IndexOf(",メンテナンスR0304B,") = -1 Then
                    dbTarget.ConnectionClose("")
                    MakeBackupFile(sTargetDir)
                    dbTarget.ConnectionPath = sTargetDir : dbTarget.ConnectionOpen("")

                    '-- 経費テーブルの修正
                    CopyTable(dbSource, dbTarget, "Expenses", , "Big,Mdl,Sml")
                    CopyTable(dbSource, dbTarget, "ExpOption", , "Big,Mdl")
                    LetDBVersionComment(dbTarget, ",メンテナンスR0304B", True)
                    ' File.Copy without an overwrite flag raises when the target exists, so the
                    ' old XML is deleted first. The replacement repeats for each matching folder
                    ' with the same file.
                    If File.Exists(gsTargetPath & "LpSijyouHolidayHosei.xml") Then File.Delete(gsTargetPath & "LpSijyouHolidayHosei.xml")
                    File.Copy(gsAppPath & "LpSijyouHolidayHosei.xml", gsTargetPath & "LpSijyouHolidayHosei.xml")
                End If

                dbTarget.ConnectionClose("")
                dbTarget.ConnectionDispose()
            End If
        Next i

        dbSource.ConnectionClose("")
        dbSource.ConnectionDispose()

        If Err.Number Then Err.Clear()
    End Sub

#End Region

End Module
End Namespace
