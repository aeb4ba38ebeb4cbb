' A form that posts a prepared invoice JSON file to the service URL given as the first
' command-line argument. On load it builds the folder path beside the executable, makes sure a log
' file exists, reads the JSON text into _jsonText and pulls the invoice number out of the XML held
' in its "File" property. The send button is enabled only when all of these steps succeed.
' Clicking it posts the stored text unchanged, logs the raw reply, and reports success or an error
' depending on whether the reply holds StatusId or Messages. Messages go to the on-screen text box
' and to a timestamped log file.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml

Public Class formSend
    ' 
    ' JSON FILE FORMAT  EXAMPLE
    '
    '    {
    '   "ContentVersion": "iSALR_1_6",
    '   "AccValueCode": <ACC_VALUE_CODE>,
    '   "AccUserCode": <ACC_USER_CODE>,
    '   "AccGuidData":
    '    "<ACC_GUID_DATA>",
    '   "File":
    '    "<?xml version=\"1.0\" encoding=\"utf-8\"?><Invoice
    ' xmlns=\"http://e-fiskalizacija.hr/Schema\">... 
    '   Base64 encoded file (xml+pdf)
    '    <FileReference>DocH.xml.pdf</FileReference>
    '    "
    '
    '

    Const _jsonDirName = "MojERacun"
    Const _jsonFileName = "ERacun.JSon"
    Const _logFileName = "sendLog.txt"
    ''' <summary>
    ''' Set during load and used by AppendLogMessage to locate the log file, so the log is only
    ''' written after load has assigned it.
    ''' </summary>
    Dim _path As String
    Dim _jsonText As String
    Dim _serviceUrl As String

    Private Sub formSend_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If no arguments passed, no idea what to do

        If Not Environment.GetCommandLineArgs.Length > 1 Then
            AppendTxtMessage("GREŠKA: Neispravan URL!")
            Exit Sub
        End If

        ' Command line arguments in order:
        ' ... URL MOJ-eRACUN servisa (obavezan)


        _serviceUrl = Environment.GetCommandLineArgs()(1)
        AppendTxtMessage("Koristim URL: " & _serviceUrl)
        ' Contains is case-sensitive, so only a lowercase "demo" in the URL marks the title.
        If _serviceUrl.Contains("demo") Then Me.Text += " DEMO"

        ' create path to MojERacun folder in ERacun folder.
        _path = Path.Combine(My.Application.Info.DirectoryPath, _jsonDirName)

        ' create logfile if not exists
        Dim logfile As String = Path.Combine(_path, _logFileName)
        If Not File.Exists(logfile) Then
            Try
                ' File.Create returns an open stream, and closing it releases the handle so later
                ' File.AppendText calls can open the file. A failure here, such as a missing
                ' folder, only warns and loading continues.
                File.Create(logfile).Close()
            Catch ex As Exception
                AppendTxtMessage("WARNING: LOG datoteka ne postoji.")
            End Try
        End If


        ' check for ERacun.JSOn file
        Dim jsonfile As String = Path.Combine(_path, _jsonFileName)
        ' On this and every other early exit, load never enables btnSend.
        If Not File.Exists(jsonfile) Then
            AppendTxtMessage("GREŠKA: Nije pronađena JSON datoteka računa!")
            Exit Sub
        End If


        ' read the json text for further processing
        Try
            _jsonText = My.Computer.FileSystem.ReadAllText(jsonfile, System.Text.Encoding.UTF8)
        Catch ex As Exception
            AppendTxtMessage("GREŠKA: Ne mogu pristupiti JSON datoteci računa!")
            AppendLogMessage("EXCEPTION " + ex.Message)
            Exit Sub
        End Try


        ' extract indoice no to display on the form
        Dim invoiceNo As String
        Try
            ' Parsing here checks that both the JSON and its embedded XML are readable before
            ' sending is allowed; the send click parses them again.
            invoiceNo = GetInvoiceNumber()
        Catch ex As Exception
            AppendTxtMessage("GREŠKA: Neispravna JSON datoteka računa!")
            AppendLogMessage("EXCEPTION " + ex.Message)
            Exit Sub
        End Try
        AppendTxtMessage("Pronađen je račun oznake: " + invoiceNo)
        AppendTxtMessage("Za slanje računa na servis Moj-eRačun, pritisnite tipku ""Pošalji račun"".")
        AppendTxtMessage("")
        btnSend.Enabled = True

    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' Disabled before posting and never re-enabled in this method, so each run sends at most
        ' once.
        btnSend.Enabled = False
        AppendTxtMessage("*** Slanje računa u tijeku ...")
        AppendTxtMessage("")
        ' create request
        Try
            ' This sits inside the Try, so a parse failure here is reported as a communication
            ' error.
            AppendLogMessage("Slanje računa broj: " + GetInvoiceNumber())
            Dim request As WebRequest = WebRequest.Create(_serviceUrl)
            request.ContentType = "application/json"
            request.Method = "POST"
            ' Disposing the writer closes the request stream, which must happen before GetResponse
            ' is called.
            Using writer = New StreamWriter(request.GetRequestStream())
                writer.Write(_jsonText)
                writer.Flush()
                writer.Close()
            End Using
            ' send request
            Dim response As WebResponse = request.GetResponse()
            Dim responseText As String
            Using responseStreamReader = New StreamReader(response.GetResponseStream())
                ' do something with response data
                responseText = responseStreamReader.ReadToEnd()
                AppendLogMessage(responseText)
            End Using
            Dim responseJson As JObject = JObject.Parse(responseText)
            ' A missing property gives Nothing, and converting it yields a null string, which
            ' counts as not sent.
            Dim StatusId As String = responseJson("StatusId")

            ' NEW Moj-Eracun service Dec 2018
            Dim StatusName As String = responseJson("StatusName")

            ' Any non-empty StatusId counts as success, whatever StatusName holds.
            If Not String.IsNullOrEmpty(StatusId) Then

                ' "Status" added to response from the service Dec 2018
                AppendTxtMessage("*** Račun je uspješno poslan na servis Moj-eRačun.")

                AppendTxtMessage("*** Status: " + StatusName)
                MessageBox.Show("Račun je uspješno poslan na servis Moj-eRačun", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' "$..Messages" searches recursively, so Messages at any depth matches.
                ' SelectToken throws if it finds more than one match, and that lands in the Catch.
                Dim messages = responseJson.SelectToken("$..Messages")
                '  old moj-eracun
                If Not messages Is Nothing Then
                    AppendTxtMessage("*** Servis Moj-eRačun je javio poruku o grešci!")
                    AppendTxtMessage("*** Poruka: " + messages.First.ToString())
                    MessageBox.Show("Došlo je do greške prilikom slanja računa!", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                '  neither - I dunno
                If String.IsNullOrEmpty(StatusId) And messages Is Nothing Then
                    AppendTxtMessage("*** Nepoznati odgovor od strane servisa Moj-eRačun")
                    AppendTxtMessage("*** Status slanja računa nije poznat.")
                    MessageBox.Show("Došlo je do greške prilikom slanja računa!", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            AppendTxtMessage("GREŠKA: Došlo je do greške u komunikaciji!")
            AppendLogMessage("EXCEPTION " + ex.Message)
            MessageBox.Show("GREŠKA: Došlo je do greške u komunikaciji!", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' end of SEND click

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Public Sub AppendTxtMessage(message As String)
        txtPoruka.AppendText(message + vbCrLf)
    End Sub

    Public Sub AppendLogMessage(message As String)
        Try
            Using writer As StreamWriter = File.AppendText(Path.Combine(_path, _logFileName))
                ' DateTime.Now.ToString uses the current culture's date format.
                writer.WriteLine(DateTime.Now.ToString +
                                 " " + message)
            End Using
        Catch ex As Exception
            ' Any write failure, not only a missing file, shows this message.
            AppendTxtMessage("INFO: LOG datoteka ne postoji!")
        End Try
    End Sub

    Public Function GetInvoiceNumber() As String
        Dim json As JObject = JObject.Parse(_jsonText)
        ' We have zInvoiceXml.xml + .pdf (but that variable is not used here for now)
        Dim invoiceXml As JToken = json("File")
        Dim doc As New XmlDocument
        ' With no resolver, the XML parser does not fetch external resources such as DTDs.
        doc.XmlResolver = Nothing
        doc.LoadXml(invoiceXml)
        ' Item(0) is Nothing when no SupplierInvoiceID element exists, so reading InnerText
        ' throws, and both callers catch that exception.
        Return doc.GetElementsByTagName("SupplierInvoiceID").Item(0).InnerText

    End Function
End Class
