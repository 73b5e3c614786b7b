' Stand-in for the top-up provider's XML API (it cannot be reached here): HTTP on loopback. It
' checks the sign, knows its products from a data file, and keeps a deposit that starts at 0;
' only POST /deposit?amount=N puts money in.
Imports System.Security.Cryptography
Imports System.Xml

Public Class TopupStub
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly User As String
    Private ReadOnly Key As String
    Private ReadOnly Products As New Dictionary(Of String, String())
    Private ReadOnly Used As New HashSet(Of String)
    Private ReadOnly Gate As New Object
    Private Deposit As Double
    Private LastTrx As Integer
    Public ReadOnly Port As Integer

    ''' <summary>
    ''' productsFile: one product a line, "code;kind;nominal;price", kind PLN (a token at once),
    ''' PULSA (in process) or DATA (done at once).
    ''' </summary>
    Public Sub New(port As Integer, user As String, key As String, productsFile As String)
        Me.Port = port
        Me.User = user
        Me.Key = key
        For Each line In File.ReadAllLines(productsFile).Where(Function(l) l.Contains(";"))
            Products(line.Split(";"c)(0)) = line.Split(";"c)
        Next
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Listener.Start()
        Dim t As New Thread(AddressOf Loop_) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Loop_()
        Do
            Dim ctx = Listener.GetContext()
            Dim answer As String
            SyncLock Gate
                If ctx.Request.Url.AbsolutePath = "/deposit" Then
                    Deposit += CDbl(ctx.Request.QueryString("amount"))
                    answer = CStr(Deposit)
                Else
                    Dim doc As New XmlDocument
                    Try
                        doc.Load(ctx.Request.InputStream)
                        answer = Topup(Function(name) doc.DocumentElement(name)?.InnerText)
                    Catch ex As XmlException
                        answer = Me.Answer(2, "XML tidak valid: " & ex.Message)
                    End Try
                End If
            End SyncLock
            Dim bytes = Encoding.UTF8.GetBytes(answer)
            ctx.Response.ContentType = "application/xml"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Shared Function Md5Hex(text As String) As String
        Using md5 As MD5 = MD5.Create()
            Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Private Function Topup(field As Func(Of String, String)) As String
        Dim refId = field("ref_id")
        Dim hp = field("hp")
        If field("commands") <> "topup" OrElse field("username") <> User OrElse field("sign") <> Md5Hex(User & Key & refId) Then Return Answer(2, "Sign tidak valid")
        If Not Products.ContainsKey(field("pulsa_code")) Then Return Answer(2, "Produk tidak dikenal: " & field("pulsa_code"))
        If Used.Contains(refId) Then Return Answer(2, "Ref ID sudah dipakai: " & refId)
        Dim product = Products(field("pulsa_code"))
        If Deposit < CDbl(product(3)) Then Return Answer(2, "Saldo deposit tidak cukup")
        Used.Add(refId)
        Deposit -= CDbl(product(3))
        LastTrx += 1
        If product(1) = "PULSA" Then Return Answer(0, "PROCESS", "")
        ' 20 digits from the request: a DATA product's serial number, or a token.
        Dim digits = String.Concat(Encoding.ASCII.GetBytes(Md5Hex(refId & hp)).Take(20).Select(Function(b) CStr(b Mod 10)))
        If product(1) = "DATA" Then Return Answer(1, "SUCCESS", digits)
        ' The token in groups of four; the R1/1300VA tariff at 1444.70 a kWh.
        Dim token = String.Join("-", Enumerable.Range(0, 5).Select(Function(i) digits.Substring(i * 4, 4)))
        Return Answer(1, "SUCCESS", token & "/PELANGGAN " & hp & "/R1/1300VA/" & (CDbl(product(2)) / 1444.7).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
    End Function

    Private Function Answer(status As Integer, message As String, Optional sn As String = "") As String
        Dim doc As New XmlDocument
        Dim mp = doc.AppendChild(doc.CreateElement("mp"))
        For Each pair In {({"status", CStr(status)}), ({"message", message}), ({"sn", sn}),
                          ({"balance", Deposit.ToString(Globalization.CultureInfo.InvariantCulture)}), ({"tr_id", If(status = 2, "", CStr(LastTrx))})}
            mp.AppendChild(doc.CreateElement(pair(0))).InnerText = pair(1)
        Next
        Return "<?xml version=""1.0""?>" & doc.OuterXml
    End Function
End Class
