' Reads datalog records from a networked reader named on the command line, appends them as text
' lines to log.txt, and then closes the form. On load it sets the reader address to 0 and keeps
' the text of the still-empty datalog record as nulldata, so SaveLog can later skip blank records.
' When the form is shown, Form1_Shown takes the IP, reader address and port from the arguments.
' ConnectAndRead then opens the socket and fetches the first record, and ReadAll drains the
' remaining records, while any failure is written with a timestamp to errlog.txt. Setting done
' lets Timer1_Tick close the form, and FormClosing disposes the socket, network and reader
' objects.
Imports DalnoVan.RdrAccess

Partial Public Class Form1
    Const bTrue As Integer = 1
    Const bFalse As Integer = 0
    Dim myIp As New DalnoVan.RdrAccess.CEldeniaComWinsock
    Dim MyRdr As New DalnoVan.RdrAccess.CEldeniaHandReader

    Dim myNetwork As New DalnoVan.RdrAccess.CEldeniaNetwork
    Dim myRdrStatus As New DalnoVan.RdrAccess.ELDENIA_STATUS
    Dim myDataLog As New DalnoVan.RdrAccess.ELDENIA_DATALOG
    Dim oldAddr As Byte
    Dim rtn As Boolean = True
    Dim StatusOfRead As Boolean = False
    Dim done As Boolean = False

    Dim args() As String = {"0"}
    Dim nulldata As String

    ''' <summary>
    ''' Builds one space-separated line: hour, minute, second, day and month, each padded to two
    ''' digits, then the year unpadded, the operator ID, the operand ID and the transaction code.
    ''' For example, 9:05:30 on day 7 of month 3, year 24, starts "09 05 30 07 03 24".
    ''' </summary>
    Private Function GetString(ByVal Datalog As ELDENIA_DATALOG) As String
        Dim hour As Byte = Datalog.pTimestamp.hour
        Dim minute As Byte = Datalog.pTimestamp.minute
        Dim second As Byte = Datalog.pTimestamp.second
        Dim day As Byte = Datalog.pTimestamp.day
        Dim month As Byte = Datalog.pTimestamp.month
        Dim year As Byte = Datalog.pTimestamp.year
        Dim ct As String = ""
        If (hour < 10) Then
            ct = "0"
        End If
        ct += hour & " "
        If (minute < 10) Then
            ct += "0"
        End If
        ct += minute & " "
        If (second < 10) Then
            ct += "0"
        End If
        ct += second & " "
        If (day < 10) Then
            ct += "0"
        End If
        ct += day & " "
        If (month < 10) Then
            ct += "0"
        End If

        ct += month & " " & year
        ct += " " & Datalog.pOperator.GetID & " " & Datalog.pOperand.GetID & " "
        If Datalog.format = ELDENIA_DATALOG_FORMAT.ELDENIA_DATALOG_FORMAT_COM2 Then
            ct += Datalog.taCode.ToString
        Else
            ct += Datalog.taCode
        End If
        ' Reads the reader setup and, only when it was read and lacks the value 2 in
        ' accountingMode, sets that value and writes the setup back.
        Dim mySettings As New ELDENIA_SETUP_DATA
        If MyRdr.CmdGetSetup(mySettings) = bTrue AndAlso (mySettings.accountingMode And 2) = 0 Then
            mySettings.accountingMode = mySettings.accountingMode Or 2
            MyRdr.CmdPutSetup(mySettings)
        End If


        Return ct
    End Function

    ''' <summary>
    ''' Returns True only when the socket connects, the reader answers, the status read succeeds,
    ''' dlog_rdy is above zero and a record is fetched. Every failing path leaves its reason in
    ''' lbl_Status, which Form1_Shown copies to errlog.txt.
    ''' </summary>
    Private Function ConnectAndRead(ByVal IpAddr As String, ByVal rdrid As Byte, ByVal port As UInt16) As Boolean
        lbl_Status.Text = ""
        lbl_Status.Text = "Connecting..." & vbCrLf
        myIp.SetPortA(port)
        myIp.Connect(IpAddr)
        ConnectAndRead = False
        If myIp.IsConnected() Then
            lbl_Status.Text = "Connected" & vbCrLf

            ' The reader is attached and given the connected socket before it is addressed or sent
            ' commands.
            myNetwork.Attach(MyRdr)
            myNetwork.SetCom(myIp)

            MyRdr.SetAddress(rdrid)

            If (MyRdr.IsConnected() = bTrue) Then
                If (MyRdr.CmdGetStatus(myRdrStatus) = bTrue) Then
                    If (myRdrStatus.dlog_rdy > 0) Then
                        rtn = MyRdr.CmdGetDatalog(myDataLog)

                        If Not rtn Then
                            Dim index As Integer = 0
                            ' Makes at most three attempts at the previous record and stops at the
                            ' first success.
                            While index < 3 And Not rtn

                                rtn = MyRdr.CmdGetPreviousDatalog(myDataLog)

                                index += 1
                            End While
                        End If
                        ConnectAndRead = rtn
                    Else
                        lbl_Status.Text = "No Logs." & vbCrLf
                    End If

                Else
                    lbl_Status.Text = "Error in Retrieving Data." & vbCrLf
                End If
            Else
                lbl_Status.Text = "Could not connect to Reader" & vbCrLf
            End If
        Else
            lbl_Status.Text = "Unable to Connect."
        End If

    End Function


    Private Function ReadAll()
        ' Loops while fetches return bTrue with a known format. The record fetched in
        ' ConnectAndRead has already been saved by Form1_Shown before this loop starts.
        While MyRdr.CmdGetDatalog(myDataLog) = bTrue And Not myDataLog.format = ELDENIA_DATALOG_FORMAT.ELDENIA_DATALOG_FORMAT_UNKNOWN
            SaveLog()
            If myDataLog.format = ELDENIA_DATALOG_FORMAT.ELDENIA_DATALOG_FORMAT_UNKNOWN Then
                Return Nothing
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Once done is set, repaints so the final status text is visible, waits 1.5 seconds and closes
    ''' the form.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If done Then
            Me.Update()
            Threading.Thread.Sleep(1500)
            Me.Close()

        End If
    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Keeps the reader's previous address in oldAddr. Because nulldata is taken before any
        ' read, it holds the text of an unfilled record.
        oldAddr = MyRdr.SetAddress(0)
        nulldata = GetString(myDataLog)
        Timer1.Enabled = True
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The socket is released first, and the network's reference to it is cleared before the
        ' network itself is disposed.
        If Not myIp.Equals(Nothing) Then
            myIp.Dispose()
            myIp = Nothing
        End If

        If Not myNetwork.Equals(Nothing) Then
            myNetwork.SetCom(Nothing)
            myNetwork.Dispose()
            myNetwork = Nothing
        End If

        MyRdr.Dispose()
    End Sub

    Private Function SaveLog()
        Dim logLine As String = GetString(myDataLog)
        logLine += vbCrLf


        ' Records whose text equals the unread-record text captured at load are not written.
        If logLine = nulldata & vbCrLf Then
            Return Nothing
        End If
        lbl_Status.Text = "Saving to log..."
        ' Appends to log.txt in the working directory, creating the file when it is absent.
        My.Computer.FileSystem.WriteAllText("log.txt", logLine, True)
        Return Nothing
    End Function

    Private Function GetArg() As String()
        Try
            Dim I As Integer = 0
            For Each Arg As String In Environment.GetCommandLineArgs
                args(I) = Arg
                I = I + 1

                If I = 2 Then
                    rdradd = args(2)
                End If
                If I = 3 Then
                    port = args(3)
                End If
            Next
        Catch ex As Exception

        Finally

        End Try


        Return args
    End Function
    ''' <summary>
    ''' Reader address 0 and port 3001 apply when the second or third argument is absent.
    ''' </summary>
    Dim rdradd As Byte = 0
    Dim port As UInt16 = 3001
    ''' <summary>
    ''' Argument 1 is the IP address, argument 2 the reader address and argument 3 the port.
    ''' Argument 0 is the program path.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim args() As String = Environment.GetCommandLineArgs()
        Dim ipaddr As String = "0"
        If (args.Length > 1) Then
            ipaddr = args(1)
        End If
        ' Setting done before returning still lets the timer close the form.
        If ipaddr = "0" Then
            lbl_Status.Text = "No Arguments..."
            done = True
            Return
        End If
        If (args.Length > 2) Then
            rdradd = args(2)
        End If
        If (args.Length > 3) Then
            port = args(3)
        End If

        MsgBox(rdradd)

        Dim result As Boolean = ConnectAndRead(ipaddr, rdradd, port)

        ' The first record already sits in myDataLog, so it is saved before ReadAll fetches the
        ' next one.
        If (result) Then
            SaveLog()
            ReadAll()
        Else
            ' Writes the local time followed by the failure message from lbl_Status.
            My.Computer.FileSystem.WriteAllText("errlog.txt", My.Computer.Clock.LocalTime.ToString + " " + lbl_Status.Text & vbCrLf, True)
        End If

        done = True

    End Sub
End Class
