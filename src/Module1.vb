Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Module Module1
    ''' <summary>
    ''' Holds the server name only after Connect has opened the connection successfully; until then
    ''' it stays empty.
    ''' </summary>
    Public gServerName, gDBaseName, gBranchName As String
    Public gInterval As Integer
    Public gLocal, gIP As String
    ''' <summary>
    ''' Single shared connection; Connect sets its connection string and opens it.
    ''' </summary>
    Public db As New SqlClient.SqlConnection
    Public gda As New DataAccess
    Public gUser, gServerUserID, gServerUserPWD, gFtpFolderPath, gFtpFolderPathBT, gESMCode As String
    Public gFtpurl As String = "ftp://ftpuser@203.0.113.10/"
    Public gFtpusername As String = "ftpuser"
    Public gFtppassword As String = "FTP_PASSWORD"
    Public gFtplocalFolderPath As String = Application.StartupPath & "\"
    Public gFtplocalFolderPathBT As String = Application.StartupPath & "\DataTransfers\BT"
    Public gAppName As String = ""
    ''' <summary>
    ''' Pattern used by FinancialYear to normalise a date, e.g. 15 March 2024 becomes "15-Mar-24".
    ''' </summary>
    Public Const DateFormat As String = "dd-MMM-yy"
    ''' <summary>
    ''' Reads the server name and database name from the first two lines of ServerName.txt beside
    ''' the executable, then calls CheckServerDetail to load SQL credentials. Every error path shows
    ''' a message and ends the application, so the function never returns False.
    ''' </summary>
    Public Function Connect() As Boolean
        On Error GoTo Err_Handler
        Dim sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\ServerName.txt")
        Dim mServerName As String = sr.ReadLine()
        ' ReadLine returns Nothing on an empty file, and VB treats Nothing as equal to "", so an
        ' empty file also ends the program here.
        If mServerName = "" Then
            MsgBox("Server Name not specified", MsgBoxStyle.Critical)
            End
        End If
        gDBaseName = sr.ReadLine()
        ' Must run before the branch below so gServerUserID is filled; if ServerDetail.txt is
        ' absent the ID stays empty and Windows integrated security is chosen instead of a SQL
        ' login.
        CheckServerDetail()
        If gDBaseName = "" Then
            MsgBox("Database Name not specified", MsgBoxStyle.Critical + MsgBoxStyle.OkCancel)
            End
        End If
        If gServerUserID = "" Then
            db.ConnectionString = "data source = " & mServerName & ";Integrated Security=True;Initial catalog=" & gDBaseName & ";MultipleActiveResultSets=True"
        Else
            db.ConnectionString = "Data Source= " & mServerName & ";Initial Catalog= " & gDBaseName & ";Persist Security Info=True;User ID=" & gServerUserID & ";password = " & gServerUserPWD & ";MultipleActiveResultSets=True"
        End If

        sr.Close()
        ' If Open throws, control jumps to Err_Handler and gServerName is left unset.
        db.Open()
        gServerName = mServerName
        Return True
Err_Handler:
        ' Both branches terminate the program; error 5 shows only the description, while other
        ' errors prefix the number.
        Select Case Err.Number
            Case 5
                MsgBox(Err.Description, MsgBoxStyle.Critical)
                End
            Case Else
                MsgBox(Err.Number & vbCrLf & Err.Description, MsgBoxStyle.Critical)
                End
        End Select
    End Function
    ''' <summary>
    ''' Reads SyncDetail.txt lines in a fixed order: branch name, sync interval, gLocal, then gIP. A
    ''' missing file is ignored silently. An empty file leaves all four globals unchanged, and lines
    ''' past the end of the file come back as Nothing.
    ''' </summary>
    Public Sub CheckAPI_Detail()
        Dim sr As StreamReader
        Try
            sr = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\SyncDetail.txt")
            If sr.EndOfStream Then
                sr.Close()
            Else
                gBranchName = sr.ReadLine
                If Not sr.EndOfStream Then
                    ' Implicit string-to-Integer conversion; non-numeric text throws and is
                    ' reported by the general Catch below.
                    gInterval = sr.ReadLine
                Else
                    gInterval = 5
                End If
                gLocal = sr.ReadLine
                gIP = sr.ReadLine
            End If

            sr.Close()
        Catch ex As FileNotFoundException

        Catch ex As Exception
            If sr IsNot Nothing Then sr.Close()
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when SyncFTP.txt exists and is non-empty. The first line becomes
    ''' gFtpFolderPath and the second becomes gFtpFolderPathBT, which is Nothing if that line is
    ''' absent.
    ''' </summary>
    Public Function CheckFTP_Detail() As Boolean
        CheckFTP_Detail = False
        Try
            Dim sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\SyncFTP.txt")
            If Not sr.EndOfStream Then
                gFtpFolderPath = sr.ReadLine
                gFtpFolderPathBT = sr.ReadLine
                CheckFTP_Detail = True
            End If

            sr.Close()
        Catch ex As FileNotFoundException

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Sub CheckServerDetail()
On Error GoTo Err_Handler

        Dim sr As StreamReader
        sr = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\ServerDetail.txt")
        ' Each line holds Base64 text produced by Encrypt; if the password line is missing,
        ' gServerUserPWD keeps its earlier value.
        gServerUserID = Decrypt(sr.ReadLine)
        If Not sr.EndOfStream Then
            gServerUserPWD = Decrypt(sr.ReadLine)
        End If
        sr.Close()
Exit Sub
Err_Handler:
        Select Case Err.Number
            ' Error 53 is VB's file-not-found, so a missing ServerDetail.txt is skipped without a
            ' message.
            Case 53
                Exit Sub
            Case Else
                If sr IsNot Nothing Then sr.Close()
                MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub
    ''' <summary>
    ''' Financial years start in April: "10-Feb-24" gives month 2, which is below 4, so the result
    ''' is 2023; "10-Jun-24" gives 2024.
    ''' </summary>
    Public Function FinancialYear(ByVal mDate As String) As Integer
        mDate = Format(CDate(mDate), DateFormat)
        Dim mYear As Integer = Year(mDate)
        Dim mMonth As Integer = Month(mDate)
        If mMonth < 4 Then
            mYear -= 1
        End If
        Return mYear
    End Function
    ''' <summary>
    ''' Converts the text to UTF-16 bytes, encrypts them with AES, and returns Base64. Because the
    ''' passphrase and salt are constant, the key and IV are identical on every call, which is what
    ''' lets Decrypt reverse the output.
    ''' </summary>
    Public Function Encrypt(ByVal encryptString As String) As String
        Dim ss As String = "ENCRYPTION_PASSPHRASE"
        Dim ClearBytes As Byte() = Encoding.Unicode.GetBytes(encryptString)
        Using Encryptor As Aes = Aes.Create()
            Dim pdb As New Rfc2898DeriveBytes(ss, New Byte() {&H0, &H0, &H0, &H0,
             &H0, &H0, &H0, &H0,
             &H0, &H0, &H0, &H0,
             &H0})
            ' Key and IV come from one derived stream in this order and size; Decrypt must request
            ' them identically.
            Encryptor.Key = pdb.GetBytes(32)
            Encryptor.IV = pdb.GetBytes(16)
            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, Encryptor.CreateEncryptor(), CryptoStreamMode.Write)
                    cs.Write(ClearBytes, 0, ClearBytes.Length)
                    ' Closing the CryptoStream flushes the final padded block before ms.ToArray is
                    ' read.
                    cs.Close()
                End Using
                encryptString = Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
        Return encryptString
    End Function
    Public Function Decrypt(ByVal cipherText As String) As String
        Dim ss As String = "ENCRYPTION_PASSPHRASE"
        ' Turns spaces back into '+' so that FromBase64String receives valid Base64.
        cipherText = cipherText.Replace(" ", "+")
        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
        Using Encryptor As Aes = Aes.Create()
            Dim pdb As New Rfc2898DeriveBytes(ss, New Byte() {&H0, &H0, &H0, &H0,
             &H0, &H0, &H0, &H0,
             &H0, &H0, &H0, &H0,
             &H0})
            Encryptor.Key = pdb.GetBytes(32)
            Encryptor.IV = pdb.GetBytes(16)
            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, Encryptor.CreateDecryptor(), CryptoStreamMode.Write)
                    cs.Write(cipherBytes, 0, cipherBytes.Length)
                    cs.Close()
                End Using
                ' Decoded as UTF-16 to match Encoding.Unicode in Encrypt.
                cipherText = Encoding.Unicode.GetString(ms.ToArray())
            End Using
        End Using
        Return cipherText
    End Function
    ''' <summary>
    ''' Stores the first line of ESMDetail.txt in gESMCode and returns True only when that file is
    ''' non-empty.
    ''' </summary>
    Public Function CheckESM_Detail() As Boolean
        CheckESM_Detail = False
        Try
            Dim sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\ESMDetail.txt")
            If Not sr.EndOfStream Then
                gESMCode = sr.ReadLine
                ' Applies the 5 default when SyncDetail.txt did not set an interval and gInterval
                ' is still 0.
                If gInterval = 0 Then
                    gInterval = 5
                End If
                CheckESM_Detail = True
            End If

            sr.Close()
        Catch ex As FileNotFoundException

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
End Module
