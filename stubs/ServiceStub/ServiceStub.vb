' STAND-IN for the Moj-eRačun web service, which can't be had here; not the real service.
' It listens on a loopback URL (first argument) and works out each answer from the invoice
' JSON posted to it, the way formSend reads answers: an accepted invoice gets StatusId and
' StatusName, a refused one a "Messages" array under the field it concerns (always HTTP 200).
' Sign-in is not rebuilt: AccValueCode, AccUserCode and AccGuidData are only checked for presence.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json.Linq

Module ServiceStub
    ReadOnly _accepted As New List(Of String)

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add(If(args.Length > 0, args(0), "http://127.0.0.1:8080/"))
        listener.Start()
        Console.WriteLine("Moj-eRačun stand-in: " & listener.Prefixes.First())
        Do
            Dim context = listener.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim bytes = Encoding.UTF8.GetBytes(Answer(body).ToString(Newtonsoft.Json.Formatting.None))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Function Answer(body As String) As JObject
        Dim json As JObject
        Try
            json = JObject.Parse(body)
        Catch ex As Exception
            Return Refusal("Request", "Neispravan JSON: " & ex.Message)
        End Try
        For Each field In {"ContentVersion", "AccValueCode", "AccUserCode", "AccGuidData", "File"}
            If json(field) Is Nothing OrElse json(field).ToString() = "" Then Return Refusal(field, "Polje " & field & " nije zadano.")
        Next
        Dim invoiceNo As String
        Try
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            doc.LoadXml(json("File").ToString())
            invoiceNo = doc.GetElementsByTagName("SupplierInvoiceID").Item(0).InnerText
        Catch ex As Exception
            Return Refusal("File", "Neispravan XML računa: nema SupplierInvoiceID.")
        End Try
        If _accepted.Contains(invoiceNo) Then Return Refusal("File", "Račun " & invoiceNo & " je već zaprimljen.")
        _accepted.Add(invoiceNo)
        Console.WriteLine("Zaprimljen račun " & invoiceNo & " pod brojem " & _accepted.Count)
        Return New JObject From {{"ElectronicId", _accepted.Count}, {"DocumentNr", invoiceNo}, {"StatusId", 30}, {"StatusName", "Zaprimljen"}}
    End Function

    Function Refusal(field As String, message As String) As JObject
        Return New JObject From {{field, New JObject From {{"Messages", New JArray(message)}}}}
    End Function
End Module
