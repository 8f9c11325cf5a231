Imports System.IO
Imports System.Security.Permissions
Public Class Watcher
    Shared mDoneDisplay As Boolean = False
    Shared mResultLock As New Object
    Public Shared Sub Main()
        Run()
    End Sub
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Private Shared Sub Run()
        Dim tempstr As String
        Dim sp As StreamReader
        Dim tmpFSW As FileSystemWatcher
        Dim temparr() As String
        Dim FSWArr As ArrayList
        Console.WriteLine("AutoUnzip Wrapper v1.0" + ControlChars.NewLine + _
        "Created By Jane Doe (jdoe@mail.example)" + ControlChars.NewLine)
        ' Dir returns an empty string when the file is missing, so the program exits before
        ' watching anything.
        If Dir(Environment.CurrentDirectory & "\watchlist.txt") = "" Then
            Console.WriteLine(Environment.CurrentDirectory & "\watchlist.txt does not exists.")
            Exit Sub
        End If
        sp = File.OpenText(Environment.CurrentDirectory & "\watchlist.txt")
        FSWArr = New ArrayList
        Do While sp.Peek <> -1
            tempstr = sp.ReadLine
            If Trim(tempstr) <> "" Then
                temparr = Split(tempstr, "|")
                ' Folders that do not exist are skipped without any message.
                If Dir(temparr(0), vbDirectory) <> "" Then
                    'Add a new Watcher for every path on the watchlist.txt
                    tmpFSW = New FileSystemWatcher()
                    tmpFSW.Path = temparr(0)
                    tmpFSW.Filter = "*.zip"
                    ' Each non-blank line is "path|flag". Flag 1 watches subfolders; any other
                    ' flag, or none, does not.
                    If UBound(temparr) > 0 AndAlso Val(temparr(1)) = 1 Then
                        tmpFSW.IncludeSubdirectories = True
                    Else
                        tmpFSW.IncludeSubdirectories = False
                    End If
                    AddHandler tmpFSW.Created, AddressOf OnCreated
                    tmpFSW.EnableRaisingEvents = True
                    FSWArr.Add(tmpFSW)
                End If
            End If
        Loop
        sp.Close()
        'Loop until ok.tmp exists. ok.tmp is created by the .cmd file that invokes this program.
        Do While Dir("ok.tmp") = "" 'Check for ok.tmp at the current directory. Do nothing while the file does not exist.
        Loop
    End Sub
    Private Shared Sub OnCreated(ByVal source As Object, ByVal e As FileSystemEventArgs)
        Dim errInfo As String = ""
        ' Events arrive on several threads at once; one write at a time keeps each path from being dropped.
        SyncLock mResultLock
            If Not SaveTextToFile(e.FullPath & ControlChars.NewLine, Environment.CurrentDirectory & "\watchresult.txt", errInfo) Then
                Console.WriteLine(e.FullPath & ": " & errInfo)
            End If
        End SyncLock
        mDoneDisplay = True
    End Sub
    Public Shared Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Dim objWriter As StreamWriter
        Try
            ' Append is False, so each new archive replaces the file's contents, and
            ' watchresult.txt holds only the most recently created path.
            objWriter = New StreamWriter(FullPath, False)
            objWriter.Write(strData)
            objWriter.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function
End Class
