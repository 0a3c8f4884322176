' One-time upgrade routines for the installed Access databases under gsTargetPath's File folder,
' plus one INI file. Most routines follow the same order: open the target, test a version marker
' (CheckDBVersion, a name in the Version comment, or a marker file), close it, take a copy with
' MakeBackupFile, reopen, apply changes, then stamp the marker so a rerun skips the work.
' Replacement data comes from seed databases in gsAppPath and is merged with CopyTable. Every
' routine starts with On Error Resume Next and ends by clearing Err, so a failing statement is
' skipped, later statements still run, and no error reaches the caller.
Imports EldeBex.LpInst2023.ModuleProc

Namespace LpInst2023
Module ModuleFunctionG

    ' 2020/08/08
    ' LpMasta.mdbに山の日レコードを追加。
    ' Google Mapsの検索アドレスを修正。
    Friend Sub UpdateGarden3MastaH2912()
        ' Under Resume Next, a failed INSERT or UPDATE does not stop the later version stamp, so
        ' the marker can be written even when a change did not apply.
        On Error Resume Next

        Dim dbTrg As New ClassHandleDatabase
        Dim sPath As String = gsTargetPath & "File\LpMasta.mdb"

        If System.IO.File.Exists(sPath) Then
            dbTrg.ConnectionPath = sPath
            dbTrg.ConnectionOpen()

            ' The connection is closed before MakeBackupFile and reopened afterwards, so the
            ' backup is taken while this code does not hold the file open.
            If CheckDBVersion(dbTrg, 2015, 1, 1) = False Then
                dbTrg.ConnectionClose()
                MakeBackupFile(sPath)

                dbTrg.ConnectionPath = sPath
                dbTrg.ConnectionOpen()

                Const sHoliday As String = "山の日;08/11;;No;Yes;Yes"
                ' The exact string is counted first and inserted only when the count is zero, so
                ' repeated runs never add a second copy; the constant has no single quote, so it
                ' is concatenated without escaping.
                If dbTrg.ExecuteScalarInteger("SELECT COUNT(HolidayString) FROM Holidays WHERE HolidayString='" & sHoliday & "'") = 0 Then
                    dbTrg.Execute("INSERT INTO Holidays (HolidayString) VALUES ('" & sHoliday & "')")
                End If

                Const sStrOld As String = "https://www.google.co.jp/maps/place/[ADRS]/"
                ' Only rows with IDs 231 to 239 whose Comment equals the old URL exactly are
                ' rewritten, so any row a user has changed keeps its value; [ADRS] stays as a
                ' placeholder in the new URL.
                dbTrg.Execute("UPDATE SetWord SET Comment='http://maps.google.co.jp/maps/search/[ADRS]' WHERE Comment='" & sStrOld & "' AND [ID]>=231 AND [ID]<=239")

                ' The version is stamped only after both changes, and this is what makes later
                ' calls skip the whole block.
                LetDBVersionString(dbTrg, "2015,1,1")
            End If

            ' Close and dispose run whether or not the upgrade block ran.
            dbTrg.ConnectionClose()
            dbTrg.ConnectionDispose()
        End If

        ' The error is only cleared, so the caller cannot tell whether anything failed.
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ' 2020/08/08
    ' LpSet.mdbの印刷インデックスと、ユーザー設定一覧説明情報を移行する。また、ユーザー設定一覧に206の情報を設定する。
    Friend Sub UpdateGarden3SetH2912()
        On Error Resume Next

        Dim dbSet As New ClassHandleDatabase
        Dim dbTrg As New ClassHandleDatabase

        ' The seed LpSetH2912.mdb must sit beside the application; without it the routine leaves
        ' at once and never opens the target.
        Dim sPath As String = gsAppPath & "LpSetH2912.mdb"
        If Not System.IO.File.Exists(sPath) Then
            Exit Sub
        End If
        dbSet.ConnectionPath = sPath
        dbSet.ConnectionOpen()

        sPath = gsTargetPath & "File\LpSet.mdb"
        If System.IO.File.Exists(sPath) Then
            dbTrg.ConnectionPath = sPath
            dbTrg.ConnectionOpen()

            ' This marker lives in LpSet.mdb and is independent of the same version number in
            ' LpMasta.mdb.
            If CheckDBVersion(dbTrg, 2015, 1, 1) = False Then
                dbTrg.ConnectionClose()
                MakeBackupFile(sPath)

                dbTrg.ConnectionPath = sPath
                dbTrg.ConnectionOpen()

                ' UserListExplain must be copied before the kind-206 step, because that step reads
                ' kind 206's UserConfigOrder from this table.
                CopyTable(dbSet, dbTrg, "PrintIndex", "", "Target")
                CopyTable(dbSet, dbTrg, "UserListExplain", "", "UserKind")
                UpdateGarden3SetH2912UserList206(dbTrg)

                LetDBVersionString(dbTrg, "2015,1,1")
            End If

            dbTrg.ConnectionClose()
            dbTrg.ConnectionDispose()
        End If

        dbSet.ConnectionClose()
        dbSet.ConnectionDispose()

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Clones the kind-205 user list rows as kind 206, then makes room for kind 206 in the
    ''' explanation ordering. For example, the row (UserCode 3, kind 205, word A, 1, 2, 3) becomes
    ''' INSERT (3, 206, 'A', 1, 2, 3).
    ''' </summary>
    Private Sub UpdateGarden3SetH2912UserList206(ByRef dbTarget As ClassHandleDatabase)
        On Error Resume Next

        Dim sSQL As String
        Dim iIndex1 As Integer

        ' Rows with UserCode below -1 are not cloned; the Using block disposes the table once the
        ' inserts finish.
        Using dTable As DataTable = dbTarget.DataTable("SELECT * FROM UserList WHERE UserCode>=-1 AND UserKind=205;")
            For iIndex1 = 0 To dTable.Rows.Count - 1
                sSQL = "INSERT INTO [UserList] (UserCode, UserKind, UserConfigWord, UserConfig1, UserConfig2, UserConfig3) VALUES ("
                sSQL &= ThatsNullNum(dTable.Rows(iIndex1)("UserCode")) & ","
                sSQL &= "206,"
                ' UserConfigWord is the only text column, so it is the only value that is quoted,
                ' with its single quotes doubled.
                sSQL &= "'" & ThatsNull(dTable.Rows(iIndex1)("UserConfigWord")).Replace("'", "''") & "',"
                sSQL &= ThatsNullNum(dTable.Rows(iIndex1)("UserConfig1")) & ","
                sSQL &= ThatsNullNum(dTable.Rows(iIndex1)("UserConfig2")) & ","
                sSQL &= ThatsNullNum(dTable.Rows(iIndex1)("UserConfig3")) & ")"
                dbTarget.Execute(sSQL)
            Next iIndex1
        End Using

        '3. ユーザー設定一覧説明情報を並びを変更
        iIndex1 = dbTarget.ExecuteScalarInteger("SELECT UserConfigOrder FROM UserListExplain WHERE UserKind=206;")
        ' iIndex1 now holds kind 206's position. Other kinds at that position or later, but below
        ' 1000, shift down by one. Example: if 206 is at 5, the old 5 becomes 6 and 6 becomes 7,
        ' while 1000 and above stay put. A result of 0 or less changes nothing.
        If iIndex1 > 0 Then
            dbTarget.Execute("UPDATE UserListExplain SET UserConfigOrder=UserConfigOrder+1 WHERE UserConfigOrder>=" & iIndex1 & " AND UserConfigOrder<1000 AND UserKind<>206")
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ' 2020/08/10
    ' LpUkeのユケで名義変更情報がある場合は、名義変更情報をクリアする
    ' 処理前にバックアップを作成する
    ' LpFileのNouの名義変更をクリアする。
    Friend Sub UpdateGarden3MitDeleteRecodeH3004()
        ' Local errors are swallowed, so a failed backup does not stop the clearing updates that
        ' follow.
        On Error Resume Next

        Dim dbUke As New ClassHandleDatabase
        Dim dbFile As New ClassHandleDatabase

        Dim sPath As String = gsTargetPath & "File\LpUke.mdb"
        Dim bProc As Boolean
        If System.IO.File.Exists(sPath) Then
            dbUke.ConnectionPath = sPath
            dbUke.ConnectionOpen()

            Dim dTable As DataTable
            ' Val turns the text UkeCode into a number so it can be matched against Ukes.UkeCode.
            ' Only Uke rows whose Ukes entries have both NowCode and Recode set, and whose
            ' MitumoriLandFile is false, are selected.
            dTable = dbUke.DataTable("SELECT UkeCode FROM Uke WHERE (((Val([UkeCode])) In (SELECT Ukes.UkeCode From Ukes WHERE (((Ukes.[NowCode])<>'') AND ((Ukes.[Recode])<>'')) GROUP BY Ukes.UkeCode)) AND ((Uke.MitumoriLandFile)=False));")
            ' The decision is made before any backup, so when no row qualifies neither file is
            ' copied or changed.
            bProc = (dTable.Rows.Count > 0)

            dbUke.ConnectionClose()
            dbUke.ConnectionDispose()

            If bProc Then
                MakeBackupFile(sPath)

                dbUke.ConnectionPath = sPath
                dbUke.ConnectionOpen()

                sPath = gsTargetPath & "File\LpFile.mdb"
                ' The Ukes updates sit inside this branch too, so when LpFile.mdb is missing
                ' nothing is cleared in either database.
                If System.IO.File.Exists(sPath) Then
                    MakeBackupFile(sPath)
                    dbFile.ConnectionPath = sPath
                    dbFile.ConnectionOpen()

                    Dim iIndex1 As Integer = 0

                    For iIndex1 = 0 To dTable.Rows.Count - 1
                        ' Only Recode values from 1000 to 9999 are cleared. Ukes is matched on the
                        ' numeric code and Nou on the same code as quoted text; for example, code
                        ' 12 gives UkeCode=12 in LpUke and UkeCode='12' in the Nou subquery.
                        dbUke.Execute("UPDATE Ukes SET Recode='' WHERE NowCode<>'' AND Recode<>'' AND UkeCode=" & ThatsNullNum(dTable.Rows(iIndex1)(0)) & " AND Recode>=1000 AND Recode<=9999;")
                        dbFile.Execute("UPDATE Nou_s SET Recode='' WHERE NowCode<>'' AND Recode<>'' AND NouCode IN (SELECT NouCode From Nou WHERE UkeCode='" & ThatsNull(dTable.Rows(iIndex1)(0)).Replace("'", "''") & "') AND Recode>=1000 AND Recode<=9999;")
                    Next iIndex1

                    dbFile.ConnectionClose()
                    dbFile.ConnectionDispose()
                End If

                dbUke.ConnectionClose()
                dbUke.ConnectionDispose()

            End If
            ' The table is disposed whether or not any update ran.
            dTable.Dispose()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ' 2020/12/30: 最後に作成したLpCriとLpValの基準をコピーするよう変更
    ' 2020/11/14
    ' 標準データのupdate処理
    Friend Sub UpdateGarden3StandardData()
        On Error Resume Next

        ' The stamp is the yyyyMMdd date followed by 9999, which makes 12 characters. It names the
        ' day's backups and is passed to LpHikitugi.exe.
        Dim sToday As String = FormatDate(Now(), "yyyyMMdd") & "9999"
        Dim sPathSystem As String = gsAppPath       '計算ソフトのファイル
        Dim sPathFile As String = gsTargetPath & "File\"
        Dim sPathOld As String = gsTargetPath & "Backup\Old\"

        Dim sTitle As String = "LpCri"
        Dim sDB As String = sTitle & ".mdb"

        ' A database is replaced only when both the shipped copy in gsAppPath and the installed
        ' copy exist.
        If System.IO.File.Exists(sPathSystem & sDB) AndAlso System.IO.File.Exists(sPathFile & sDB) Then
            Dim sOld As String = sTitle & sToday & ".old"
            '既にある場合はバックアップを作成しない
            If System.IO.File.Exists(sPathFile & sOld) = False Then
                If System.IO.File.Exists(sPathFile & sDB) Then
                    ' A copy goes to Backup\Old unless one with the same stamp is already there.
                    ' The rename then moves the file away, so the Kill below only fires when the
                    ' .old already existed.
                    If System.IO.File.Exists(sPathOld & sTitle & sToday & ".mdb") = False Then
                        System.IO.File.Copy(sPathFile & sDB, sPathOld & sTitle & sToday & ".mdb")
                    End If
                    Rename(sPathFile & sDB, sPathFile & sOld)
                End If
            End If
            If System.IO.File.Exists(sPathFile & sDB) Then
                Kill(sPathFile & sDB)
            End If
            System.IO.File.Copy(sPathSystem & sDB, sPathFile & sDB)
            ' ChangeMdb is run on the freshly copied file.
            gclsHandleDao.ChangeMdb(sPathFile & sDB)
        End If

        ' LpVal goes through the same backup, rename and replace sequence, sharing the stamp with
        ' LpCri.
        sTitle = "LpVal"
        sDB = sTitle & ".mdb"

        If System.IO.File.Exists(sPathSystem & sDB) AndAlso System.IO.File.Exists(sPathFile & sDB) Then
            Dim sOld As String = sTitle & sToday & ".old"
            '既にある場合はバックアップを作成しない
            If System.IO.File.Exists(sPathFile & sOld) = False Then
                If System.IO.File.Exists(sPathFile & sDB) Then
                    If System.IO.File.Exists(sPathOld & sTitle & sToday & ".mdb") = False Then
                        System.IO.File.Copy(sPathFile & sDB, sPathOld & sTitle & sToday & ".mdb")
                    End If
                    Rename(sPathFile & sDB, sPathFile & sOld)
                End If
            End If
            If System.IO.File.Exists(sPathFile & sDB) Then
                Kill(sPathFile & sDB)
            End If
            System.IO.File.Copy(sPathSystem & sDB, sPathFile & sDB)
            gclsHandleDao.ChangeMdb(sPathFile & sDB)
        End If

        ' The helper program runs hidden with the stamp and NoMessage, even when neither database
        ' was replaced.
        ExecuteFile(gsTargetPath & "LpHikitugi.exe", sToday & " NoMessage", True, ProcessWindowStyle.Hidden)

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The existing value is read through Section plus GetString, while the writes name their
    ''' sections explicitly between OpenData and CloseData.
    ''' </summary>
    Friend Sub UpdateGarden3IniR0507()
        On Error Resume Next

        Dim sIni As String = gsTargetPath & "LpGarden.ini"
        If System.IO.File.Exists(sIni) Then
            Dim clsIni As New ClassHandleIniFile
            clsIni.FileName = gsTargetPath & "LpGarden.ini"

            clsIni.Section = "MitumoriCover"
            ' Only the MitumoriCover key is tested. When it is blank, the two Seikyu keys are
            ' overwritten as well, even if they already held values.
            If clsIni.GetString("TaxPerFormat") = "" Then
                clsIni.OpenData()
                clsIni.WriteData("MitumoriCover", "TaxPerFormat", "[税率]％")
                clsIni.WriteData("Seikyu", "TaxPerFormat", "[税率]％")
                clsIni.WriteData("Seikyu", "TaxPerNotVisible", "0")
                clsIni.CloseData(True)
            End If

            clsIni = Nothing
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ' 2021/07/12
    ' LpMasta.mdbの登記記録名義の書式をデフォルト値に更新する
    Friend Sub UpdateGarden3MastaR0507()
        On Error Resume Next

        Dim dbTrg As New ClassHandleDatabase
        Dim sPath As String = gsTargetPath & "File\LpMasta.mdb"

        If System.IO.File.Exists(sPath) Then
            dbTrg.ConnectionPath = sPath
            dbTrg.ConnectionOpen()

            ' Marker 2015,1,2 guards a single-row change, so the update runs once per database.
            If CheckDBVersion(dbTrg, 2015, 1, 2) = False Then
                dbTrg.ConnectionClose()
                MakeBackupFile(sPath)

                dbTrg.ConnectionPath = sPath
                dbTrg.ConnectionOpen()

                ' Only the SetWord row with ID 1505 has Number set to 1.
                dbTrg.Execute("UPDATE SetWord SET [Number]=1 WHERE [ID]=1505")

                LetDBVersionString(dbTrg, "2015,1,2")
            End If

            dbTrg.ConnectionClose()
            dbTrg.ConnectionDispose()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ' 2021/07/12
    ' LpMasta.mdbのマップアドレスのURLを修正する。
    Friend Sub UpdateGarden3MastaR0509()
        On Error Resume Next

        Dim dbSet As New ClassHandleDatabase
        Dim dbTrg As New ClassHandleDatabase

        ' The seed LpMastaR0509.mdb must exist, or the routine leaves before touching the target.
        Dim sPath As String = gsAppPath & "LpMastaR0509.mdb"
        If Not System.IO.File.Exists(sPath) Then
            Exit Sub
        End If
        dbSet.ConnectionPath = sPath
        dbSet.ConnectionOpen()

        sPath = gsTargetPath & "File\LpMasta.mdb"
        If System.IO.File.Exists(sPath) Then
            dbTrg.ConnectionPath = sPath
            dbTrg.ConnectionOpen()

            If CheckDBVersion(dbTrg, 2015, 1, 3) = False Then
                Dim dTable As DataTable

                ' IDs 231 to 238 are read into memory before CopyTable overwrites SetWord, so the
                ' user's earlier values can be written back afterwards.
                dTable = dbTrg.DataTable("SELECT * FROM SetWord WHERE [ID]>=231 AND [ID]<239 ORDER BY [ID];")
                dbTrg.ConnectionClose()

                MakeBackupFile(sPath)

                dbTrg.ConnectionPath = sPath
                dbTrg.ConnectionOpen()

                ' SetWord is replaced from the seed, matched on ID.
                CopyTable(dbSet, dbTrg, "SetWord", "", "ID")

                Dim iIndex As Integer
                ' Custom rows are rewritten into IDs 233 onward, in ID order. Rows whose Comment
                ' is one of the listed map URLs, or empty, are skipped and use no ID. Example: if
                ' 231 and 232 hold listed URLs and 233 and 234 are custom, those two go back to
                ' 233 and 234.
                Dim iID As Integer = 233
                For iIndex = 0 To dTable.Rows.Count - 1
                    Dim sComment As String = ThatsNull(dTable.Rows(iIndex)("Comment"))
                    If sComment = "http://search.map.yahoo.co.jp/search?p=[ADRS]" OrElse sComment = "https://maps.google.co.jp/maps/search/[ADRS]" OrElse sComment = "http://maps.google.co.jp/maps/search/[ADRS]" OrElse sComment = "https://map.yahoo.co.jp/search?q=[ADRS]" OrElse sComment = "" Then
                        '生きているアドレスは修正しない
                    Else
                        Dim sSQL As String = "UPDATE SetWord SET [Content]='" & ThatsNull(dTable.Rows(iIndex)("Content")).Replace("'", "''") & "',"
                        sSQL &= "[Number]=" & ThatsNullInt(dTable.Rows(iIndex)("Number")).ToString & ", "
                        sSQL &= "[Comment]='" & ThatsNull(dTable.Rows(iIndex)("Comment")).Replace("'", "''") & "' "
                        sSQL &= "WHERE [ID]=" & iID.ToString
                        dbTrg.Execute(sSQL)

                        iID = iID + 1
                        ' After ID 239 is written the loop stops, so at most seven rows are
                        ' restored.
                        If iID > 239 Then
                            Exit For
                        End If
                    End If
                Next

                LetDBVersionString(dbTrg, "2015,1,3")
            End If

            dbTrg.ConnectionClose()
            dbTrg.ConnectionDispose()
        End If

        dbSet.ConnectionClose()
        dbSet.ConnectionDispose()

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' sValue has the form marker file|name|price column. The name is recorded in the Version
    ''' comment, and the marker file is copied into gsTargetPath when the import finishes.
    ''' </summary>
    Friend Sub UpdateGarden3CriRoumu(sValue As String)
        On Error Resume Next

        ' LpCriに労務レコードをインポートする処理

        '内容説明
        '・バージョンテーブルのコメントに引数の名前が含まれていなければ処理する
        '・LpCriをバックアップ
        '・LpCriRoumu.mdbにあるレコードのうち、LpCriに存在しないものは追加し、存在するものは更新する
        '・LpCriRoumu.mdbにある労務補正レコードをコピーする
        '・完了したら、バージョンテーブルのコメントに引数の名前を追記する
        '      引数 sValue は　ファイル名|名前|単価の列名

        Dim sMarkerFile = sValue.Split("|"c)(0)      '適用済みの判定に使うファイル名
        Dim sDefName = sValue.Split("|"c)(1)  '
        Dim sColumn = sValue.Split("|"c)(2)   '単価の列名

        '引数のチェック
        If sDefName = "" OrElse sColumn = "" Then
            ' An empty name or column aborts with a message before any database is opened.
            MsgBox("引数が間違っています。。処理を中止します。")
            Exit Sub
        End If

        ' The marker file already being in gsTargetPath means the import was applied before.
        If System.IO.File.Exists(gsTargetPath & sMarkerFile) Then
            MsgBox("すでに適用されています。処理を中止します。")
            Exit Sub
        End If


        Dim dbCriRoumu As New ClassHandleDatabase
        Dim dbTrg As New ClassHandleDatabase

        Dim dTableCri As DataTable
        Dim dTableRoumu As DataTable

        Dim sPath As String = gsAppPath & "LpCriRoumu.mdb"

        If Not System.IO.File.Exists(sPath) Then
            Exit Sub
        End If
        dbCriRoumu.ConnectionPath = sPath
        dbCriRoumu.ConnectionOpen()

        sPath = gsTargetPath & "File\LpCri.mdb"
        If System.IO.File.Exists(sPath) Then
            dbTrg.ConnectionPath = sPath
            dbTrg.ConnectionOpen()

            ' A trailing comma is added so a name at the end still matches ",name,". For example,
            ' ",A,B" becomes ",A,B,", which contains ",B,", while the name "A" does not match
            ' ",AB,".
            Dim sComment As String = dbTrg.ExecuteScalarString("SELECT Comment FROM Version") & ","
            If sComment.IndexOf("," & sDefName & ",") = -1 Then
                dbTrg.ConnectionClose()
                MakeBackupFile(sPath)

                dbTrg.ConnectionPath = sPath
                dbTrg.ConnectionOpen()

                dTableCri = dbCriRoumu.DataTable("SELECT * FROM Cri")
                ' The existing 81-prefixed rows are loaded once for lookups; rows inserted by this
                ' loop are not added to this in-memory table.
                dTableRoumu = dbTrg.DataTable("SELECT * FROM Cri WHERE LEFT(Code,2)='81';")
                ' New rows get successive Index values after the current maximum for 8101 codes;
                ' for example, a maximum of 40 gives 41, then 42.
                Dim iMaxIndex As Integer = dbTrg.ExecuteScalarInteger("SELECT MAX([Index]) FROM Cri WHERE LEFT(Code,4)='8101';")

                Dim iIndex1 As Integer
                Dim sCode As String
                Dim decPrice1, decPrice2 As Decimal
                Dim sSQL As String
                Dim dR() As DataRow

                For iIndex1 = 0 To dTableCri.Rows.Count - 1

                    sCode = ThatsNull(dTableCri.Rows(iIndex1)("Code"))
                    decPrice1 = ThatsNullNum(dTableCri.Rows(iIndex1)(sColumn))
                    ' Price2 is 80 percent of Price1, rounded down by Int; for example, 1234
                    ' becomes 987.2 and then 987.
                    decPrice2 = Int(decPrice1 * 0.8D)

                    ' Rows with an empty code or a zero price are ignored, whether or not they
                    ' already exist in the target.
                    If sCode <> "" AndAlso decPrice1 <> 0 Then
                        sSQL = ""
                        dR = dTableRoumu.Select("Code='" & sCode.Replace("'", "''") & "'")

                        If dR.Length = 0 Then
                            ' An insert fills Price3 to Price10 with zero.
                            sSQL = "INSERT INTO Cri (Code,cName,cStand,cUnit,Price1,Price2,Price3,Price4,Price5,Price6,Price7,Price8,Price9,Price10,[Index]) VALUES ("
                            sSQL &= "'" & sCode.Replace("'", "''") & "',"
                            sSQL &= "'" & ThatsNull(dTableCri.Rows(iIndex1)("cName")).Replace("'", "''") & "',"
                            sSQL &= "'" & ThatsNull(dTableCri.Rows(iIndex1)("cStand")).Replace("'", "''") & "',"
                            sSQL &= "'" & ThatsNull(dTableCri.Rows(iIndex1)("cUnit")).Replace("'", "''") & "',"
                            sSQL &= decPrice1.ToString & ","
                            sSQL &= decPrice2.ToString & ","
                            sSQL &= "0,0,0,0,0,0,0,0,"
                            sSQL &= (iMaxIndex + 1).ToString & ");"
                            iMaxIndex = iMaxIndex + 1
                        Else
                            ' An update changes only the name, spec, unit, Price1 and Price2, and
                            ' leaves Index and the other prices as they are.
                            sSQL = "UPDATE Cri SET "
                            sSQL &= "cName='" & ThatsNull(dTableCri.Rows(iIndex1)("cName")).Replace("'", "''") & "',"
                            sSQL &= "cStand='" & ThatsNull(dTableCri.Rows(iIndex1)("cStand")).Replace("'", "''") & "',"
                            sSQL &= "cUnit='" & ThatsNull(dTableCri.Rows(iIndex1)("cUnit")).Replace("'", "''") & "',"
                            sSQL &= "Price1=" & decPrice1.ToString & ","
                            sSQL &= "Price2=" & decPrice2.ToString & " "
                            sSQL &= "WHERE Code='" & sCode.Replace("'", "''") & "';"
                        End If
                        dbTrg.Execute(sSQL)
                    End If
                Next iIndex1

                'ここでCriに関するインポートは完了

                CopyTable(dbCriRoumu, dbTrg, "RoumuHosei", "", "")
                ' The name is appended to the Version comment after RoumuHosei is copied. This is
                ' what the check above looks for next time, and the marker file copy follows it.
                LetDBVersionComment(dbTrg, "," & sDefName, True)

                '適用済みの印としてファイルをコピー
                System.IO.File.Copy(gsAppPath & sMarkerFile, gsTargetPath & sMarkerFile)
            End If

            ' The target is closed whether or not the import ran.
            dbTrg.ConnectionClose()
            dbTrg.ConnectionDispose()
        End If

        ' The seed database is closed last, after the target.
        dbCriRoumu.ConnectionClose()
        dbCriRoumu.ConnectionDispose()

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

End Module
End Namespace
