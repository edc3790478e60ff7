' Appends timestamped entries to a daily export log file in a Log subfolder of the configured log
' path, and creates that folder when it is missing. Each call opens the file in append mode and
' writes a header line. When detail text is given, it also writes the detail and a dashed
' separator, then closes the file.
Imports System.IO
Imports System.Globalization

Module ExportDataUtilModule

    Friend Function WriteDataLogFile(clsVariable As ClassGlobalVariable, logHeader As String, logDetail As String) As Boolean
        Dim seper, fileName As String
        seper = System.IO.Path.DirectorySeparatorChar
        Dim provider As CultureInfo = CultureInfo.InvariantCulture

        Dim path As String = clsVariable.WriteLogPath + seper + "Log"
        ' Folder creation is outside the Try, so an error here is thrown to the caller instead of
        ' making the function return False.
        If Not Directory.Exists(path) Then
            Directory.CreateDirectory(path)
        End If
        fileName = "ExportToTRCloud_Log_"
        ' Only the day goes into the name, as two-digit day, two-digit month and four-digit year
        ' with no separators, so every call on the same calendar day appends to one file. The
        ' invariant culture keeps the digits the same whatever the machine's locale.
        fileName = fileName + Now.ToString("ddMMyyyy", provider) + ".txt"
        fileName = path + seper + fileName
        Try
            ' Using closes the writer and the file on a failed write too.
            Using fs As FileStream = New FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.Write)
                Using sr As New StreamWriter(fs)

                    sr.WriteLine(Now.ToString("dd-MM-yyyy HH:mm:ss:fff", provider) + " : " + logHeader)
                    ' VB treats Nothing as equal to an empty string, so both skip the detail and
                    ' the separator. Detail made only of spaces skips the detail line but still
                    ' writes the separator.
                    If logDetail <> "" Then
                        If Trim(logDetail) <> "" Then
                            sr.WriteLine(logDetail)
                        End If
                        sr.WriteLine("--------------------------------------------------------------------------------")
                    End If

                End Using
            End Using

        Catch ex As Exception
            WriteDataLogFile = False
            Exit Function
        End Try
        Return True
    End Function

End Module
