Imports System.IO
Imports System.Text

Namespace LpInst
''' <summary>
''' Helpers shared by the update steps: paths, values, settings files, files and versions.
''' </summary>
Module ModuleProc

#Region "パス"
    ''' <summary>
    ''' Adds a trailing "\" to a path that has none.
    ''' </summary>
    Friend Function AddYenMark(ByVal sPath As String) As String
        sPath = ThatsNull(sPath)
        If Not sPath.EndsWith("\") Then sPath &= "\"
        Return sPath
    End Function

    ''' <summary>
    ''' Removes one trailing "\" from a path.
    ''' </summary>
    Friend Function DeleteYenMark(ByVal sPath As String) As String
        sPath = ThatsNull(sPath)
        If sPath.EndsWith("\") Then sPath = sPath.Substring(0, sPath.Length - 1)
        Return sPath
    End Function

    ''' <summary>
    ''' A rule's folder: a relative folder lies under the installed product's folder, an absolute
    ''' one is kept as it is.
    ''' </summary>
    Friend Function ToRealPath(ByVal sPath As String) As String
        sPath = ThatsNull(sPath)
        If sPath.StartsWith("\") OrElse sPath.StartsWith("/") OrElse Mid(sPath, 2, 1) = ":" Then
            Return AddYenMark(sPath)
        End If
        Return AddYenMark(gsTargetPath & sPath)
    End Function

    ''' <summary>
    ''' The Windows folder; GetPathWindows gives it with a trailing "\".
    ''' </summary>
    Friend Function GetWindowsDir() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.Windows)
    End Function

    Friend Function GetPathWindows() As String
        Return AddYenMark(GetWindowsDir())
    End Function

    ''' <summary>
    ''' The folder part of a path, with its trailing separator.
    ''' </summary>
    Private Function GetFolderPart(ByVal sPath As String) As String
        Return Left(sPath, Math.Max(InStrRev(sPath, "\"), InStrRev(sPath, "/")))
    End Function
#End Region

#Region "値"
    ''' <summary>
    ''' A value as text; Nothing and DBNull give "".
    ''' </summary>
    Friend Function ThatsNull(ByVal vValue As Object) As String
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return ""
        Return CStr(vValue)
    End Function

    ''' <summary>
    ''' A value as a number; Nothing, DBNull and text that is no number give 0.
    ''' </summary>
    Friend Function ThatsNullNum(ByVal vValue As Object) As Decimal
        If vValue Is Nothing OrElse IsDBNull(vValue) OrElse Not IsNumeric(vValue) Then Return 0
        Return CDec(vValue)
    End Function

    Friend Function ThatsNullInt(ByVal vValue As Object) As Integer
        Return CInt(ThatsNullNum(vValue))
    End Function

    Friend Function FormatDate(ByVal dtValue As Date, ByVal sFormat As String) As String
        Return dtValue.ToString(sFormat)
    End Function

    ''' <summary>
    ''' Splits a command line into its arguments; text in double quotes stays one argument.
    ''' </summary>
    Friend Function GetCommandArray(ByVal sCommand As String) As String()
        Dim colArgs As New List(Of String)
        Dim sbArg As New StringBuilder
        Dim bQuoted As Boolean = False
        Dim bHasArg As Boolean = False
        For Each c As Char In ThatsNull(sCommand)
            If c = """"c Then
                bQuoted = Not bQuoted
                bHasArg = True
            ElseIf Char.IsWhiteSpace(c) AndAlso Not bQuoted Then
                If bHasArg Then colArgs.Add(sbArg.ToString())
                sbArg.Clear()
                bHasArg = False
            Else
                sbArg.Append(c)
                bHasArg = True
            End If
        Next
        If bHasArg Then colArgs.Add(sbArg.ToString())
        Return colArgs.ToArray()
    End Function
#End Region

#Region "設定ファイル"
    ''' <summary>
    ''' Reads a settings file of the form root / section element / key element holding the value.
    ''' A missing file, section or key reads as "".
    ''' </summary>
    Friend Function GetXmlSettingStr(ByVal sFileName As String, ByVal sSection As String, ByVal sKey As String) As String
        If Not File.Exists(sFileName) Then Return ""
        Dim xKey As XElement = GetXmlElement(LoadXml(sFileName).Root, sSection, sKey, False)
        If xKey Is Nothing Then Return ""
        Return xKey.Value
    End Function

    Friend Function GetXmlSettingInteger(ByVal sFileName As String, ByVal sSection As String, ByVal sKey As String) As Integer
        Return ThatsNullInt(GetXmlSettingStr(sFileName, sSection, sKey))
    End Function

    ''' <summary>
    ''' Writes one value; the file, section and key are made when missing and the rest is kept.
    ''' </summary>
    Friend Sub PutXmlSetting(ByVal sFileName As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        Dim xDoc As XDocument
        If File.Exists(sFileName) Then
            xDoc = LoadXml(sFileName)
        Else
            xDoc = New XDocument(New XElement("Setting"))
        End If
        GetXmlElement(xDoc.Root, sSection, sKey, True).Value = ThatsNull(sValue)
        Using fs As New FileStream(sFileName, FileMode.Create, FileAccess.Write)
            xDoc.Save(fs)
        End Using
    End Sub

    ''' <summary>
    ''' Writes one of the installed product's customising settings, kept in its LandSetting.xml.
    ''' </summary>
    Friend Sub PutXmlSettingCustomizeData(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        PutXmlSetting(gsTargetPath & "LandSetting.xml", sSection, sKey, sValue)
    End Sub

    Private Function LoadXml(ByVal sFileName As String) As XDocument
        Using fs As New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return XDocument.Load(fs)
        End Using
    End Function

    Private Function GetXmlElement(ByVal xParent As XElement, ByVal sSection As String, ByVal sKey As String, ByVal bMake As Boolean) As XElement
        For Each sName As String In {sSection, sKey}
            Dim xChild As XElement = xParent.Elements().FirstOrDefault(Function(x) x.Name.LocalName = sName)
            If xChild Is Nothing Then
                If Not bMake Then Return Nothing
                xChild = New XElement(sName)
                xParent.Add(xChild)
            End If
            xParent = xChild
        Next
        Return xParent
    End Function
#End Region

#Region "ファイル"
    ''' <summary>
    ''' Copies the files that match a pattern such as "C:\Src\*.dll" into a folder, which is made
    ''' when missing. Subfolders follow when bSubDir is set; files with the skip extension stay.
    ''' </summary>
    Friend Sub MultiFileCopy(ByVal sSource As String, ByVal sTargetDir As String, ByVal bSubDir As Boolean, ByVal bOverwrite As Boolean, Optional ByVal sSkipExtension As String = "")
        Dim sSourceDir As String = GetFolderPart(sSource)
        Dim sPattern As String = Mid(sSource, Len(sSourceDir) + 1)
        sTargetDir = AddYenMark(sTargetDir)
        If Not Directory.Exists(sTargetDir) Then Directory.CreateDirectory(sTargetDir)

        For Each sFile As String In Directory.GetFiles(sSourceDir, sPattern)
            Dim sName As String = Path.GetFileName(sFile)
            If sSkipExtension <> "" AndAlso sName.EndsWith(sSkipExtension, StringComparison.OrdinalIgnoreCase) Then Continue For
            If bOverwrite OrElse Not File.Exists(sTargetDir & sName) Then File.Copy(sFile, sTargetDir & sName, True)
        Next

        If bSubDir Then
            For Each sDir As String In Directory.GetDirectories(sSourceDir)
                MultiFileCopy(AddYenMark(sDir) & sPattern, sTargetDir & Path.GetFileName(sDir), True, bOverwrite, sSkipExtension)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes a folder and all that is below it.
    ''' </summary>
    Friend Sub MultiRmDir(ByVal sDir As String)
        If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
    End Sub

    ''' <summary>
    ''' Keeps a copy of a file beside it before it is changed, named as ProcInstall names its .old
    ''' files: "LpSet.mdb" becomes "LpSet" &amp; gsToday &amp; ".old". With bOverwrite False, a
    ''' copy made earlier in the same minute is kept.
    ''' </summary>
    Friend Sub MakeBackupFile(ByVal sPath As String, Optional ByVal bOverwrite As Boolean = True)
        Dim sDir As String = GetFolderPart(sPath)
        Dim sFileName As String = Mid(sPath, Len(sDir) + 1)
        Dim nDot As Integer = InStr(sFileName, ".")
        If nDot > 0 Then sFileName = Left(sFileName, nDot - 1)
        Dim sOld As String = sDir & sFileName & gsToday & ".old"

        If File.Exists(sOld) AndAlso Not bOverwrite Then Exit Sub
        If File.Exists(sPath) Then File.Copy(sPath, sOld, True)
    End Sub

    ''' <summary>
    ''' True when no other process holds the file (a missing file is free too).
    ''' </summary>
    Friend Function CheckFileAccess(ByVal sPath As String) As Boolean
        If Not File.Exists(sPath) Then Return True
        Try
            Using fs As New FileStream(sPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Friend Function IsFilesUsing(ByVal sPath As String) As Boolean
        Return Not CheckFileAccess(sPath)
    End Function

    Friend Sub ExecuteFile(ByVal sPath As String, ByVal sArguments As String, ByVal bWait As Boolean, ByVal nWindowStyle As ProcessWindowStyle)
        Dim psi As New ProcessStartInfo(sPath, sArguments)
        psi.WindowStyle = nWindowStyle
        Using proc As Process = Process.Start(psi)
            If bWait Then proc.WaitForExit()
        End Using
    End Sub
#End Region

#Region "バージョン"
    ''' <summary>
    ''' A file's version text, "" when it has none.
    ''' </summary>
    Friend Function GetFileVersion(ByVal sPath As String) As String
        If Not File.Exists(sPath) Then Return ""
        Return ThatsNull(FileVersionInfo.GetVersionInfo(sPath).FileVersion)
    End Function

    ''' <summary>
    ''' Dotted version text to a number that orders as the versions do: each of up to six parts
    ''' takes four digits, so 2020.1.10 is larger than 2020.1.9.
    ''' </summary>
    Friend Function GetVersionNumeric(ByVal sVersion As String) As Decimal
        Dim sParts() As String = Split(ThatsNull(sVersion), ".")
        Dim nResult As Decimal = 0
        For i As Integer = 0 To 5
            nResult *= 10000
            If i <= UBound(sParts) Then nResult += Math.Min(ThatsNullNum(Trim(sParts(i))), 9999)
        Next
        Return nResult
    End Function
#End Region

#Region "登録"
    ''' <summary>
    ''' The two halves of the key that CheckNumberB decrypts with. This source holds no key.
    ''' </summary>
    Friend Function GetShortP() As String
        Return ""
    End Function

    Friend Function GetLongP() As String
        Return ""
    End Function
#End Region

#Region "都道府県"
    Private ReadOnly msPrefFullNames() As String = {
        "北海道", "青森県", "岩手県", "宮城県", "秋田県", "山形県", "福島県",
        "茨城県", "栃木県", "群馬県", "埼玉県", "千葉県", "東京都", "神奈川県",
        "新潟県", "富山県", "石川県", "福井県", "山梨県", "長野県", "岐阜県",
        "静岡県", "愛知県", "三重県", "滋賀県", "京都府", "大阪府", "兵庫県",
        "奈良県", "和歌山県", "鳥取県", "島根県", "岡山県", "広島県", "山口県",
        "徳島県", "香川県", "愛媛県", "高知県", "福岡県", "佐賀県", "長崎県",
        "熊本県", "大分県", "宮崎県", "鹿児島県", "沖縄県"}

    ''' <summary>
    ''' A prefecture's short name ("東京") to its full name ("東京都"), as the price columns are
    ''' named; a name that is no prefecture is returned as it is.
    ''' </summary>
    Friend Function GetPrefFullName(ByVal sPrefName As String) As String
        For Each sFullName As String In msPrefFullNames
            If sPrefName = sFullName OrElse sPrefName = Left(sFullName, Len(sFullName) - 1) Then Return sFullName
        Next
        Return sPrefName
    End Function
#End Region

End Module
End Namespace
