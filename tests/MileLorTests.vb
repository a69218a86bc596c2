Imports System.Xml

Public Class MileLorTests

    Private Const Schema As String = "001_MileLor/sql/schema.sql"
    Private Const File10 As String = "IT0123456789002403_00042.xml"
    Private Const File11 As String = "IT0123456789002403_00043.xml"
    Private Const File12 As String = "IT0123456789002404_00044.xml"

    ''' <summary>A database from the schema with the rows of MileLorSeed.sql, and an installed MileLor whose Path_FE is its "fe" folder.</summary>
    Private Function Prepare(ByRef exe As String) As String
        Dim db = NewDatabase(Schema)
        ' The seed file must end each statement with ";" followed directly by a line feed; text
        ' split any other way reaches Sql as one statement, and the empty or blank chunk left
        ' after the last separator is skipped by the length check.
        For Each stmt In File.ReadAllText(Path.Combine(RepoRoot, "tests", "MileLorSeed.sql")).Split({";" & vbLf}, StringSplitOptions.None)
            If stmt.Trim().Length > 0 Then Sql(db, stmt)
        Next
        exe = Install("001_MileLor/src", "MileLor.exe")
        ' The output folder is created before the run, so the GetFiles assertions work even when
        ' no invoice is written.
        Directory.CreateDirectory(FeFolder(exe))
        ' Without a WHERE clause every settings row is updated, so the executable writes its XML
        ' into the folder that Load, FeFolder and the GetFiles assertions read.
        Sql(db, "UPDATE Impostazioni_Funzionamento SET Path_FE=@p0", FeFolder(exe))
        Return db
    End Function

    Private Function FeFolder(exe As String) As String
        Return Path.Combine(Path.GetDirectoryName(exe), "fe")
    End Function

    Private Function Log(exe As String) As String
        Dim f = Path.Combine(Path.GetDirectoryName(exe), "MileLor.log")
        ' A missing log becomes an empty string, so a failed run's Contains assertions fail with a
        ' message instead of throwing on a missing file.
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    ''' <summary>
    ''' Returns the raw scalar rather than a string, so a skipped invoice's unset column can be
    ''' checked as DBNull.
    ''' </summary>
    Private Function FileName(db As String, codice As String) As Object
        Return Scalar(db, "SELECT Nome_File_FE FROM Testate_FA WHERE Codice=@p0", codice)
    End Function

    Private Function Run(exe As String, db As String, mode As String) As Integer
        ' The executable gets three space-separated arguments (server, database, mode), and its
        ' exit code is returned unchanged.
        Return RunExe(exe, SqlServer() & " " & db & " " & mode)
    End Function

    ''' <summary>The text of each node the path selects, joined with "|".</summary>
    Private Function V(doc As XmlDocument, xpath As String) As String
        ' Paths are relative to the root element, and an "a|b" union yields nodes in document
        ' order, not in the order written; an empty selection gives "". A parent's InnerText joins
        ' its children's text with no separator.
        Return String.Join("|", doc.DocumentElement.SelectNodes(xpath).Cast(Of XmlNode)().Select(Function(n) n.InnerText))
    End Function

    ''' <summary>The names of a node's children, in document order.</summary>
    Private Function Kids(doc As XmlDocument, xpath As String) As String
        ' Throws if the path matches nothing; XmlDocument drops whitespace-only text by default,
        ' so normally only element names are listed.
        Return String.Join(",", doc.DocumentElement.SelectSingleNode(xpath).ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.Name))
    End Function

    Private Function Load(exe As String, name As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(Path.Combine(FeFolder(exe), name))
        ' The root must be qualified while the header is unqualified; the unprefixed XPath in V
        ' and Kids matches only unqualified elements, so every later query depends on these
        ' checks.
        Assert.Equal("http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2", doc.DocumentElement.NamespaceURI)
        Assert.Equal("FatturaElettronica", doc.DocumentElement.LocalName)
        Assert.Equal("", doc.DocumentElement.SelectSingleNode("FatturaElettronicaHeader").NamespaceURI)
        Return doc
    End Function

    <Fact>
    Public Sub Mode1_WritesTheXmlOfEachSelectedInvoiceAndRecordsItsName()
        Dim exe As String = Nothing
        Dim db = Prepare(exe)
        ' A row with no document subtype is written as a credit note, as subtype 2 is.
        Sql(db, "UPDATE wTmp_MovimentiPN SET DareAvere=NULL WHERE Codice=@p0", "12_1")
        ' Exit code 0 means every selected invoice was written.
        Assert.Equal(0, Run(exe, db, "1"))
        Assert.Contains("Elaborazione completata.", Log(exe))
        Assert.Equal(File10, FileName(db, "10_1"))
        Assert.Equal(File11, FileName(db, "11_1"))
        Assert.Equal(File12, FileName(db, "12_1"))
        ' After a successful write the error column holds an empty string, not NULL.
        Assert.Equal("", Scalar(db, "SELECT Log_FE FROM Testate_FA WHERE Codice=@p0", "10_1"))

        ' A person as customer, with the stamp and the payment details.
        Dim x = Load(exe, File10)
        ' Compare FPA12 for the public-entity customer of File11.
        Assert.Equal("FPR12", x.DocumentElement.GetAttribute("versione"))
        Assert.Equal("DatiTrasmissione,CedentePrestatore,CessionarioCommittente", Kids(x, "FatturaElettronicaHeader"))
        Const T As String = "FatturaElettronicaHeader/DatiTrasmissione/"
        Assert.Equal("IdTrasmittente,ProgressivoInvio,FormatoTrasmissione,CodiceDestinatario,ContattiTrasmittente", Kids(x, T.TrimEnd("/"c)))
        ' The union returns IdTrasmittente's two children first, then ProgressivoInvio,
        ' FormatoTrasmissione and CodiceDestinatario, as they appear in the document.
        Assert.Equal("IT|01234567890|A1101|FPR12|0000000", V(x, T & "IdTrasmittente/*|" & T & "ProgressivoInvio|" & T & "FormatoTrasmissione|" & T & "CodiceDestinatario"))
        Const C As String = "FatturaElettronicaHeader/CedentePrestatore/"
        Assert.Equal("IdFiscaleIVA,Anagrafica,RegimeFiscale", Kids(x, C & "DatiAnagrafici"))
        Assert.Equal("IT|01234567890|Palestra Sole SRL|RF01", V(x, C & "DatiAnagrafici/IdFiscaleIVA/*|" & C & "DatiAnagrafici/Anagrafica/*|" & C & "DatiAnagrafici/RegimeFiscale"))
        Assert.Equal("Via Roma 1|20100|Milano|IT", V(x, C & "Sede/*"))
        Const K As String = "FatturaElettronicaHeader/CessionarioCommittente/"
        Assert.Equal("DatiAnagrafici,Sede", Kids(x, K.TrimEnd("/"c)))
        Assert.Equal("CodiceFiscale,Anagrafica", Kids(x, K & "DatiAnagrafici"))
        Assert.Equal("RSSMRA80A01F205X", V(x, K & "DatiAnagrafici/CodiceFiscale"))
        Assert.Equal("Nome,Cognome", Kids(x, K & "DatiAnagrafici/Anagrafica"))
        Assert.Equal("Mario|Rossi", V(x, K & "DatiAnagrafici/Anagrafica/*"))
        Assert.Equal("Indirizzo,CAP,Comune,Provincia,Nazione", Kids(x, K & "Sede"))
        Assert.Equal("Via Verdi 2|20121|Milano|MI|IT", V(x, K & "Sede/*"))
        Assert.Equal("DatiGenerali,DatiBeniServizi,DatiPagamento", Kids(x, "FatturaElettronicaBody"))
        Const G As String = "FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento"
        Assert.Equal("TipoDocumento,Divisa,Data,Numero,DatiBollo,ImportoTotaleDocumento,Causale", Kids(x, G))
        ' DatiBollo has two children, so its InnerText runs them together as "SI2.00"; the total
        ' is 100.00 + 20.00 + 2.00 = 122.00.
        Assert.Equal("TD01|EUR|2024-03-05|A1_10_1|SI2.00|122.00|Abbonamento marzo", V(x, G & "/*"))
        Const B As String = "FatturaElettronicaBody/DatiBeniServizi/"
        Assert.Equal("NumeroLinea,Descrizione,Quantita,PrezzoUnitario,PrezzoTotale,AliquotaIVA,Natura", Kids(x, B & "DettaglioLinee"))
        Assert.Equal("1|Abbonamento annuale|1.00|100.00|100.00|0.00|N4", V(x, B & "DettaglioLinee[1]/*"))
        Assert.Equal("2|Quota associativa annuale|1.00|20.00|20.00|0.00|N4", V(x, B & "DettaglioLinee[2]/*"))
        Assert.Equal("3|Bollo in fattura|1.00|2.00|2.00|0.00|N1", V(x, B & "DettaglioLinee[3]/*"))
        ' One summary per nature code: N1 holds the 2.00 stamp line and N4 holds 100.00 + 20.00 =
        ' 120.00, both with rate and tax 0.00.
        Assert.Equal("0.00|N1|2.00|0.00", V(x, B & "DatiRiepilogo[Natura='N1']/*"))
        Assert.Equal("0.00|N4|120.00|0.00", V(x, B & "DatiRiepilogo[Natura='N4']/*"))
        Assert.Equal(2, x.DocumentElement.SelectNodes(B & "DatiRiepilogo").Count)
        Assert.Equal("CondizioniPagamento,DettaglioPagamento", Kids(x, "FatturaElettronicaBody/DatiPagamento"))
        Assert.Equal("TP02|MP05|2024-03-31|122.00|IT60X0542811101000000123456", V(x, "FatturaElettronicaBody/DatiPagamento//*[not(*)]"))

        ' An entity as customer, a contract with CIG (FPA12), two lines of one package grouped, one of them split payment.
        x = Load(exe, File11)
        Assert.Equal("FPA12", x.DocumentElement.GetAttribute("versione"))
        Assert.Equal("FPA12|UFABCD|protocollo@pec.lodi.it", V(x, T & "FormatoTrasmissione|" & T & "CodiceDestinatario|" & T & "PECDestinatario"))
        Assert.Equal("IdFiscaleIVA,CodiceFiscale,Anagrafica", Kids(x, K & "DatiAnagrafici"))
        ' Leaf elements only: the two parts of IdFiscaleIVA, then CodiceFiscale, then
        ' Denominazione.
        Assert.Equal("IT|84507570152|84507570152|Comune di Lodi", V(x, K & "DatiAnagrafici//*[not(*)]"))
        Assert.Equal("Denominazione", Kids(x, K & "DatiAnagrafici/Anagrafica"))
        Assert.Equal("Piazza Broletto 1|26900|Lodi|LO|IT", V(x, K & "Sede/*"))
        ' There is no stamp or Causale here, and the total is 80.00 + 11.00 + 6.60 = 97.60.
        Assert.Equal("TD01|EUR|2024-03-06|A1_11_1|97.60", V(x, G & "/*"))
        Assert.Equal("DatiGeneraliDocumento,DatiContratto", Kids(x, "FatturaElettronicaBody/DatiGenerali"))
        Assert.Equal("CT-7|2024-01-10|J11B22000000001|Z1234567AB", V(x, "FatturaElettronicaBody/DatiGenerali/DatiContratto/*"))
        ' The package appears as one 80.00 line, while the summaries below split its taxable
        ' amount 50.00 + 30.00.
        Assert.Equal("1|Corso nuoto|1.00|80.00|80.00|22.00", V(x, B & "DettaglioLinee/*"))
        Assert.Equal("22.00|50.00|11.00", V(x, B & "DatiRiepilogo[not(EsigibilitaIVA)]/*"))
        ' The split-payment summary is picked by having EsigibilitaIVA: 30.00 at 22% gives 6.60,
        ' and 50.00 at 22% gives 11.00 for the ordinary one.
        Assert.Equal("22.00|30.00|6.60|S|IVA scissione dei pagamenti - Art. 17-ter del D.P.R. n. 633/1972", V(x, B & "DatiRiepilogo[EsigibilitaIVA]/*"))
        ' This invoice has no payment section at all.
        Assert.Equal(0, x.DocumentElement.SelectNodes("FatturaElettronicaBody/DatiPagamento").Count)

        ' The credit note links the invoice whose line it reverses and carries that invoice's contract.
        x = Load(exe, File12)
        Assert.Equal("FPA12", x.DocumentElement.GetAttribute("versione"))
        ' The credit note total is 50.00 + 11.00 = 61.00.
        Assert.Equal("TD04|EUR|2024-03-20|NC_12_1|61.00", V(x, G & "/*"))
        Assert.Equal("DatiGeneraliDocumento,DatiContratto,DatiFattureCollegate", Kids(x, "FatturaElettronicaBody/DatiGenerali"))
        ' Number and date are those of File11's DatiGeneraliDocumento.
        Assert.Equal("A1_11_1|2024-03-06", V(x, "FatturaElettronicaBody/DatiGenerali/DatiFattureCollegate/*"))
        Assert.Equal("CT-7|2024-01-10|J11B22000000001|Z1234567AB", V(x, "FatturaElettronicaBody/DatiGenerali/DatiContratto/*"))
        Assert.Equal("1|Corso nuoto|1.00|50.00|50.00|22.00", V(x, B & "DettaglioLinee/*"))
        Assert.Equal("22.00|50.00|11.00", V(x, B & "DatiRiepilogo/*"))
    End Sub

    <Fact>
    Public Sub Modes2And3_EndAtTheRefusedPaDigitaleLicence()
        Dim exe As String = Nothing
        Dim db = Prepare(exe)
        Sql(db, "UPDATE wTmp_MovimentiPN SET Codice2N=7, Tipologia=1")
        For Each mode In {"2", "3"}
            ' Both modes fail with the same exit code.
            Assert.Equal(255, Run(exe, db, mode))
        Next
        Dim text = Log(exe)
        ' Split length minus one counts occurrences; two means one per run, which requires the log
        ' to accumulate across runs.
        Assert.Equal(2, text.Split({"Si è verificato un errore durante la richiesta della licenza di PA Digitale - "}, StringSplitOptions.None).Length - 1)
        Assert.Equal(2, text.Split({"Elaborazione non riuscita."}, StringSplitOptions.None).Length - 1)
        ' The refusal happens before anything is written or any invoice column is set.
        Assert.Empty(Directory.GetFiles(FeFolder(exe)))
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM Testate_FA WHERE NOT Nome_File_FE IS NULL OR NOT Stato_FE IS NULL OR NOT ID_Coda_FE IS NULL")))
    End Sub

    <Fact>
    Public Sub RefusesToStartWithoutModeOrSettings()
        ' A fresh schema with no settings row and no seed.
        Dim db = NewDatabase(Schema)
        Dim exe = Install("001_MileLor/src", "MileLor.exe")
        ' No mode.
        Assert.Equal(255, RunExe(exe, SqlServer() & " " & db))
        Assert.Contains("Impossibile avviare TO.M.M.YS. Invoicer." & vbCrLf, Log(exe))
        ' Mode 1 without a licence, then mode 2 without a password.
        Sql(db, "INSERT INTO Impostazioni_Funzionamento (User_FE, Pwd_FE, Path_FE) VALUES (@p0, @p1, @p2)", "u", "p", FeFolder(exe))
        Assert.Equal(255, Run(exe, db, "1"))
        ' The licence is now present but the password is gone, which mode 2 refuses.
        Sql(db, "UPDATE Impostazioni_Funzionamento SET Licenza_FE=@p0, Pwd_FE=NULL", "LIC-001")
        Assert.Equal(255, Run(exe, db, "2"))
        Dim text = Log(exe)
        ' Three failed starts leave exactly two messages with the settings hint, so one start
        ' failure is logged without it.
        Assert.Equal(2, text.Split({"Impossibile avviare TO.M.M.YS. Invoicer." & vbCrLf & "Verificare le impostazioni."}, StringSplitOptions.None).Length - 1)
        Assert.DoesNotContain("Avviato", text)
    End Sub

    <Fact>
    Public Sub Mode1_SkipsAnInvoiceWithIncompleteCustomerAndStopsWithoutIban()
        ' The first invoice's customer has no address: it is skipped, the others are written, and the run returns 1.
        Dim exe As String = Nothing
        Dim db = Prepare(exe)
        ' Only invoice 10_1 belongs to customer C1.
        Sql(db, "UPDATE Anagrafica_Clienti SET Indirizzo=NULL WHERE Codice_Cliente=@p0", "C1")
        ' Exit code 1 marks a partial failure, distinct from 0 for full success and 255 for a
        ' stopped run.
        Assert.Equal(1, Run(exe, db, "1"))
        Assert.Contains("Dati anagrafici dell'utente mancanti per la fattura A1 10_1", Log(exe))
        Assert.Contains("Elaborazione non riuscita per alcune fatture.", Log(exe))
        Assert.IsType(Of DBNull)(FileName(db, "10_1"))
        Assert.Equal(File11, FileName(db, "11_1"))
        Assert.Equal(File12, FileName(db, "12_1"))
        ' GetFiles gives no guaranteed order, so names are sorted before comparing.
        Assert.Equal({File11, File12}, Directory.GetFiles(FeFolder(exe)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())

        ' Payment details without the issuer's IBAN stop the whole run at the first invoice with -1.
        db = Prepare(exe)
        Sql(db, "UPDATE Anagrafica_Intestazioni_FA SET IBAN=NULL")
        Assert.Equal(255, Run(exe, db, "1"))
        Assert.Contains("IBAN mancante per la ragione sociale", Log(exe))
        Assert.Contains("Elaborazione non riuscita.", Log(exe))
        Assert.Empty(Directory.GetFiles(FeFolder(exe)))
        ' The stop comes before any invoice records a file name.
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM Testate_FA WHERE NOT Nome_File_FE IS NULL")))
    End Sub

End Class
