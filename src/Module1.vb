' Loads SQL Server connection settings from text files beside the executable and opens the shared
' connection held in db. Connect reads the server and database names, then calls CheckServerDetail
' for optional credentials and CheckLinkServer for linked-server names. It builds the connection
' string from the globals those helpers fill. Every failure in Connect ends the process instead of
' returning.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms.Application

Module Module1
    Public db As New SqlConnection
    Public gda As New DataAccess
    Public gServerName, gDBaseName, gBranchName, gInterval, _
     gLocal, gIP, gUser, gServerUserID, gServerUserPWD _
    , gdbName_HO, gdbName_Branch1, gdbName_Branch2, gdbName_Branch3 _
    , gLinkSrv_HO, gLinkSrv_Branch1, gLinkSrv_Branch2, gLinkSrv_Branch3 As String

    Public Sub Main()
        ' Connect either returns True or ends the program, so this message appears only after the
        ' connection opens.
        If Connect() Then MsgBox("Connected to " & gDBaseName & " on " & gServerName, MsgBoxStyle.Information)
    End Sub

    Public Function Connect() As Boolean

        On Error GoTo errorcheck

        Dim objReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\ServerName.txt")

        Dim tmpServerName As String

        ' An empty file makes ReadLine return Nothing, which equals "" here, so that case also
        ' stops the program.
        tmpServerName = objReader.ReadLine
        If tmpServerName = "" Then
            MsgBox("Server Name not specified", MsgBoxStyle.Critical)
            End
        End If

        gDBaseName = objReader.ReadLine



        ' The credential check must run before the connection string is built, because the string
        ' depends on gServerUserID.
        CheckServerDetail()

        CheckLinkServer()

        If gDBaseName = "" Then
            MsgBox("Database Name not specified", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
            End
        End If




        ' Without credentials, Windows authentication is used: for example, server SRV1 and
        ' database Sales give "data source = SRV1;Integrated Security=True;Initial
        ' catalog=Sales;MultipleActiveResultSets=True".
        If gServerUserID = "" Then
            db.ConnectionString = "data source = " & tmpServerName & ";Integrated Security=True;Initial catalog=" & gDBaseName & ";MultipleActiveResultSets=True"
        Else
            db.ConnectionString = "Data Source= " & tmpServerName & ";Initial Catalog= " & gDBaseName & ";Persist Security Info=True;User ID=" & gServerUserID & ";password = " & gServerUserPWD & ";MultipleActiveResultSets=True"
        End If


        gdbName_HO = objReader.ReadLine
        gdbName_Branch1 = objReader.ReadLine
        gdbName_Branch2 = objReader.ReadLine
        gdbName_Branch3 = objReader.ReadLine


        objReader.Close()


        db.Open()

        ' This is set only after db.Open succeeds.
        gServerName = tmpServerName
        Return True

errorcheck:
        Select Case Err.Number
            Case 5
                MsgBox(Err.Description, MsgBoxStyle.Critical)
                End
            Case Else
                MsgBox(Err.Number & vbNewLine & Err.Description, MsgBoxStyle.Critical)
                End
        End Select

    End Function

    Public Sub CheckServerDetail()
        On Error GoTo errorcheck


        Dim objReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\ServerDetail.txt")

        gServerUserID = objReader.ReadLine
        ' The password line is optional.
        If objReader.EndOfStream = False Then
            gServerUserPWD = objReader.ReadLine
        End If

        objReader.Close()
        Exit Sub
errorcheck:
        Select Case Err.Number
            ' Error 53 (file not found) is ignored, so a missing ServerDetail.txt leaves the user
            ' ID empty.
            Case 53

            Case Else
                MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub

    Public Sub CheckLinkServer()
        On Error GoTo errorcheck

        Dim objReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\LinkServer.txt")

        gLinkSrv_HO = objReader.ReadLine

        gLinkSrv_Branch1 = objReader.ReadLine


        gLinkSrv_Branch2 = objReader.ReadLine
        gLinkSrv_Branch3 = objReader.ReadLine



        objReader.Close()
        Exit Sub
errorcheck:
        Select Case Err.Number
            ' A missing LinkServer.txt is likewise ignored, so the linked-server names stay unset.
            Case 53

            Case Else
                MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub




End Module
