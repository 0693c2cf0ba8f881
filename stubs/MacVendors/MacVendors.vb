' Stand-in for the MAC address vendor look-up web service that the BLE page asks for the vendor of
' each new beacon address (setting BeaconVendorURL). Listens on 127.0.0.1, port from its argument:
' GET /<address> answers, as plain text, the organization that Debian's ieee-data OUI list
' (/usr/share/ieee-data/oui.txt) gives for the address's first three octets, or HTTP 404.
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module MacVendors
    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim c As HttpListenerContext = listener.GetContext()
            ' "/12:34:56:78:9A:BC" (or with "-" or no separators) gives "123456".
            Dim sOui As String = Left(Regex.Replace(c.Request.Url.AbsolutePath, "[^0-9A-Fa-f]", "").ToUpper, 6)
            ' oui.txt has a line "123456     (base 16)		<organization>" per assignment.
            Dim sLine As String = File.ReadLines("/usr/share/ieee-data/oui.txt").FirstOrDefault(
                Function(l) sOui.Length = 6 AndAlso l.StartsWith(sOui & " ") AndAlso l.Contains("(base 16)"))
            If sLine Is Nothing Then
                c.Response.StatusCode = 404
            Else
                Dim b() As Byte = Encoding.UTF8.GetBytes(sLine.Substring(sLine.IndexOf("(base 16)") + 9).Trim)
                c.Response.ContentType = "text/plain; charset=utf-8"
                c.Response.OutputStream.Write(b, 0, b.Length)
            End If
            c.Response.Close()
        Loop
    End Sub
End Module
