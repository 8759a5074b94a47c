' Stand-in for the web application's REST interface, which these machines lack. It listens on
' 127.0.0.1 on the port given as its first argument and serves what the program calls:
'   GET  rest/staff/all      <xml> with one <staff> element per row of staff.txt
'                            ("id|staff_name|staff_location_id|direct_dial")
'   POST rest/tapi/register  <xml> holding a new 16-character token
'   POST rest/calls/call     and  POST rest/tapi/error  are stored.
' Every request that changes something is appended to posts.txt (second argument, else beside
' the program) as "path|form data"; a registration is stored with its token, so a web dial
' request to the dialer port can be sent with it.
Imports System.IO
Imports System.Net
Imports System.Text

Module RestService

    Private sPostsFile As String

    Sub Main(ByVal sArgs() As String)
        Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
        sPostsFile = If(sArgs.Length > 1, sArgs(1), Path.Combine(sBase, "posts.txt"))
        Dim oListener As New HttpListener()
        oListener.Prefixes.Add("http://127.0.0.1:" & sArgs(0) & "/")
        oListener.Start()
        Console.WriteLine("REST stand-in on http://127.0.0.1:" & sArgs(0) & "/")
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Try
                Answer(oContext, Path.Combine(sBase, "staff.txt"))
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal oContext As HttpListenerContext, ByVal sStaffFile As String)
        Dim sPath As String = oContext.Request.Url.AbsolutePath.TrimEnd("/"c)
        Dim sForm As String = New StreamReader(oContext.Request.InputStream, Encoding.UTF8).ReadToEnd()
        Dim sAnswer As String = "<xml></xml>"
        oContext.Response.StatusCode = 200
        If oContext.Request.HttpMethod = "GET" And sPath.EndsWith("/rest/staff/all") Then
            Dim oXml As New Xml.XmlDocument()
            oXml.AppendChild(oXml.CreateElement("xml"))
            For Each sRow As String In File.ReadAllLines(sStaffFile)
                Dim sFields() As String = sRow.Split("|"c)
                If sFields.Length < 4 Then Continue For
                Dim oStaff As Xml.XmlElement = oXml.CreateElement("staff")
                oStaff.SetAttribute("id", sFields(0))
                oStaff.SetAttribute("staff_name", sFields(1))
                oStaff.SetAttribute("staff_location_id", sFields(2))
                oStaff.SetAttribute("direct_dial", sFields(3))
                oXml.DocumentElement.AppendChild(oStaff)
            Next
            sAnswer = oXml.OuterXml
        ElseIf oContext.Request.HttpMethod = "POST" And sPath.EndsWith("/rest/tapi/register") Then
            Dim sToken As String = Guid.NewGuid().ToString("N").Substring(0, 16)
            sAnswer = "<xml>" & sToken & "</xml>"
            Store(sPath, sForm & "&token=" & sToken)
        ElseIf oContext.Request.HttpMethod = "POST" And (sPath.EndsWith("/rest/calls/call") Or sPath.EndsWith("/rest/tapi/error")) Then
            Store(sPath, sForm)
        Else
            oContext.Response.StatusCode = 404
        End If
        Dim bAnswer() As Byte = Encoding.UTF8.GetBytes(sAnswer)
        oContext.Response.ContentType = "text/xml"
        oContext.Response.OutputStream.Write(bAnswer, 0, bAnswer.Length)
        oContext.Response.Close()
    End Sub

    Private Sub Store(ByVal sPath As String, ByVal sForm As String)
        SyncLock sPostsFile
            File.AppendAllText(sPostsFile, sPath & "|" & Net.WebUtility.UrlDecode(sForm) & Environment.NewLine)
        End SyncLock
        Console.WriteLine(sPath & "|" & sForm)
    End Sub

End Module
