''' <summary>
''' Folders, settings, files, fields and logging shared by the start-up module.
''' </summary>
Public Module pelritoUtils

    ''' <summary>
    ''' System temp folder without a trailing separator, so callers append "\name".
    ''' </summary>
    Public Function GetTempFolder() As String
        Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
    End Function

    Public Sub WriteCompleteFile(sFile As String, sText As String)
        File.WriteAllText(sFile, sText)
    End Sub

    Public Function GetMyDaldarixFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix"
    End Function

    Public Function GetMyMappingDeskTopFolder() As String
        Return GetMyDaldarixFolder() & "\MappingDesktop"
    End Function

    Public Function GetMyMappingMobileFolder() As String
        Return GetMyDaldarixFolder() & "\MappingMobile"
    End Function

    ''' <summary>
    ''' Value of the first KEY=value line whose key matches, not case-sensitive; sDefault when the
    ''' file or the key is missing.
    ''' </summary>
    Public Function GetSetting(sKey As String, sFile As String, sDefault As String) As String
        If Not File.Exists(sFile) Then Return sDefault

        For Each sLine As String In File.ReadAllLines(sFile)
            Dim iPos As Integer = sLine.IndexOf("="c)
            If iPos > 0 AndAlso String.Equals(sLine.Substring(0, iPos).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                Return sLine.Substring(iPos + 1).Trim
            End If
        Next

        Return sDefault
    End Function

    Public Function GetConfigSetting(sKey As String) As String
        Return GetSetting(sKey, GetMyDaldarixFolder() & "\k-Config.txt", "")
    End Function

    ''' <summary>
    ''' Waits while open windows keep painting, as no message loop runs for the progress window.
    ''' </summary>
    Public Sub pauseForSecs(dSecs As Double)
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(dSecs)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < dtEnd
    End Sub

    Public Function GetFileLength(sFile As String) As Long
        If Not File.Exists(sFile) Then Return 0
        Return New FileInfo(sFile).Length
    End Function

    Public Sub DeleteFile(sFile As String)
        If File.Exists(sFile) Then File.Delete(sFile)
    End Sub

    ''' <summary>
    ''' Field i, counted from 0; "" past the end.
    ''' </summary>
    Public Function getCSVField(i As Integer, sLine As String, sDelim As String) As String
        Dim vFields() As String = sLine.Split(New String() {sDelim}, StringSplitOptions.None)
        If i >= vFields.Length Then Return ""
        Return vFields(i)
    End Function

    Public Function getCSVFieldN(i As Integer, sLine As String, sDelim As String) As Double
        Dim dValue As Double = 0
        Double.TryParse(getCSVField(i, sLine, sDelim), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue)
        Return dValue
    End Function

    Public Function ToInt(s As String) As Integer
        Dim iValue As Integer = 0
        Integer.TryParse(s, iValue)
        Return iValue
    End Function

    Public Sub logtofile(sMsg As String)
        File.AppendAllText(GetMyDaldarixFolder() & "\k-Log.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sMsg & Environment.NewLine)
    End Sub

    Public Function getAppPath() As String
        Return Application.StartupPath
    End Function

End Module
