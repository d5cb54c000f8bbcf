' Gathers facts about the running machine and sends reports: process memory and free disk space in
' megabytes, the host's first IP address, and a plain-text error email to a list of recipients.
' Each function stands alone, with no shared state, and releases the objects it creates before
' returning.
Imports System.Management
Imports System.Diagnostics
Imports System.Net.Mail
Imports System.Net
Public Module WeblogFunctions

    Public Function GetMemory() As Single
        Dim currentProcess As Process
        Dim mem As Single

        ' ---- Get the current process
        currentProcess = Process.GetCurrentProcess()
        ' ---- Compute the WorkingSet64 value in MB
        mem = currentProcess.WorkingSet64 / (1024 * 1024)
        ' ---- Close the Process object
        currentProcess.Close()
        ' ---- Release the Process object
        currentProcess.Dispose()

        Return mem
    End Function

    Public Function GetFreeSpace(ByVal DriveLetter As String) As Long
        ' DriveLetter is passed without its colon, so C becomes deviceid="C:".
        Dim wmiPath As String = "win32_logicaldisk.deviceid=""" & DriveLetter & ":"""
        Dim disk As New ManagementObject(wmiPath)
        Dim strSize As String
        Dim size, size2 As Long

        disk.Get()
        strSize = disk("FreeSpace").ToString()
        size = CType(strSize, Long)
        ' The division yields a Double that is rounded into the Long, so 1,572,864 bytes (1.5 MB)
        ' is stored as 2.
        size2 = size / (1024 * 1024)

        disk.Dispose()
        disk = Nothing

        GC.Collect()
        Return size2

    End Function

    Public Sub SendEmail(ByVal bodyText As String, ByVal AllMailAdress() As String, ByVal Host As String, ByVal Port As String)

        ' ---- envois d'un courrier électronique pour rendre compte du problème
        Using msg As New MailMessage
            Dim addressFrom As New MailAddress("auto-reply@mailer.example", "Routing System")

            msg.From = addressFrom

            ' An empty address list sends nothing. Each address goes through MailAddress, which
            ' throws on a malformed one before anything is sent.
            If AllMailAdress.Length > 0 Then
                For i = 0 To AllMailAdress.Length - 1
                    Dim addressTo As New MailAddress(AllMailAdress(i))
                    msg.To.Add(addressTo)
                Next

                ' Définis l'objet du courrier
                msg.Subject = "error report"
                ' Définis le corps du courrier
                msg.Body = bodyText

                ' Instancie un nouveau SmtpClient
                Using client As New SmtpClient(Host, Port)

                    ' Envoie le message
                    client.Send(msg)
                End Using

            End If
        End Using

    End Sub

    Public Function GetIPAdress() As String
        Dim IPAdress As String = ""
        Dim sHostName As String
        Dim ipE As IPHostEntry
        Dim ipA() As IPAddress

        Try
            sHostName = Dns.GetHostName()
            ipE = Dns.GetHostByName(sHostName)
            ipA = ipE.AddressList

            ' Only the first resolved address is returned; any failure, including an empty list,
            ' yields the error text instead of an exception.
            IPAdress = ipA(0).ToString
        Catch ex As Exception
            IPAdress = "(error: the IP adress could not be found)"
        End Try

        Return IPAdress

    End Function

End Module
