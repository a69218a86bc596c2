' Stand-in for the Dylog FatturaPA component, which can't be had here: SaveFatturaPA_v1_2 writes the invoice model
' as a FatturaPA 1.2 XML file (root in the schema's namespace with its versione attribute, unqualified children in
' the schema's order, unset values left out). Failures come back in Error, as MileLor reads them.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports FatturaElettronica_v1_2

Namespace FatturaPA

    Public Class FatturaPAManager
        Private Const Ns As String = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"

        Public Property [Error] As String
        Public Property LicenseID As String

        Public Sub SaveFatturaPA_v1_2(ByVal fattura As FatturaElettronicaType, ByVal path As String)
            [Error] = Nothing
            Try
                ' The whole document is built in memory first, so a failure leaves no partial file behind.
                Dim buffer As New MemoryStream()
                Dim settings As New XmlWriterSettings With {.Indent = True, .Encoding = New UTF8Encoding(False)}
                Using w = XmlWriter.Create(buffer, settings)
                    w.WriteStartDocument()
                    w.WriteStartElement("p", "FatturaElettronica", Ns)
                    w.WriteAttributeString("versione", fattura.versione)
                    Header(w, fattura.FatturaElettronicaHeader)
                    For Each b In fattura.Bodies
                        Body(w, b)
                    Next
                    w.WriteEndElement()
                    w.WriteEndDocument()
                End Using
                File.WriteAllBytes(path, buffer.ToArray())
            Catch ex As Exception
                [Error] = ex.Message
            End Try
        End Sub

        Private Sub Header(ByVal w As XmlWriter, ByVal h As FatturaElettronicaHeaderType)
            If h Is Nothing Then Return
            w.WriteStartElement("FatturaElettronicaHeader")
            Dim t = h.DatiTrasmissione
            If t IsNot Nothing Then
                w.WriteStartElement("DatiTrasmissione")
                IdFiscale(w, "IdTrasmittente", t.IdTrasmittente)
                Value(w, "ProgressivoInvio", t.ProgressivoInvio)
                Value(w, "FormatoTrasmissione", t.FormatoTrasmissione)
                Value(w, "CodiceDestinatario", t.CodiceDestinatario)
                If t.ContattiTrasmittente IsNot Nothing Then
                    w.WriteStartElement("ContattiTrasmittente")
                    w.WriteEndElement()
                End If
                Value(w, "PECDestinatario", t.PECDestinatario)
                w.WriteEndElement()
            End If
            Dim c = h.CedentePrestatore
            If c IsNot Nothing Then
                w.WriteStartElement("CedentePrestatore")
                If c.DatiAnagrafici IsNot Nothing Then
                    w.WriteStartElement("DatiAnagrafici")
                    IdFiscale(w, "IdFiscaleIVA", c.DatiAnagrafici.IdFiscaleIVA)
                    Anagrafica(w, c.DatiAnagrafici.Anagrafica)
                    Value(w, "RegimeFiscale", c.DatiAnagrafici.RegimeFiscale)
                    w.WriteEndElement()
                End If
                Indirizzo(w, c.Sede)
                w.WriteEndElement()
            End If
            Dim cc = h.CessionarioCommittente
            If cc IsNot Nothing Then
                w.WriteStartElement("CessionarioCommittente")
                If cc.DatiAnagrafici IsNot Nothing Then
                    w.WriteStartElement("DatiAnagrafici")
                    IdFiscale(w, "IdFiscaleIVA", cc.DatiAnagrafici.IdFiscaleIVA)
                    Value(w, "CodiceFiscale", cc.DatiAnagrafici.CodiceFiscale)
                    Anagrafica(w, cc.DatiAnagrafici.Anagrafica)
                    w.WriteEndElement()
                End If
                Indirizzo(w, cc.Sede)
                w.WriteEndElement()
            End If
            w.WriteEndElement()
        End Sub

        Private Sub Body(ByVal w As XmlWriter, ByVal b As FatturaElettronicaBodyType)
            w.WriteStartElement("FatturaElettronicaBody")
            Dim g = b.DatiGenerali
            If g IsNot Nothing Then
                w.WriteStartElement("DatiGenerali")
                Dim d = g.DatiGeneraliDocumento
                If d IsNot Nothing Then
                    w.WriteStartElement("DatiGeneraliDocumento")
                    Value(w, "TipoDocumento", d.TipoDocumento)
                    Value(w, "Divisa", d.Divisa)
                    Value(w, "Data", d.Data)
                    Value(w, "Numero", d.Numero)
                    If d.DatiBollo IsNot Nothing Then
                        w.WriteStartElement("DatiBollo")
                        Value(w, "BolloVirtuale", d.DatiBollo.BolloVirtuale)
                        Value(w, "ImportoBollo", d.DatiBollo.ImportoBollo)
                        w.WriteEndElement()
                    End If
                    Value(w, "ImportoTotaleDocumento", d.ImportoTotaleDocumento)
                    For Each causale In d.Causale
                        Value(w, "Causale", causale)
                    Next
                    w.WriteEndElement()
                End If
                For Each contratto In g.DatiContratto
                    Correlato(w, "DatiContratto", contratto)
                Next
                For Each collegata In g.DatiFattureCollegate
                    Correlato(w, "DatiFattureCollegate", collegata)
                Next
                w.WriteEndElement()
            End If
            Dim s = b.DatiBeniServizi
            If s IsNot Nothing Then
                w.WriteStartElement("DatiBeniServizi")
                For Each l In s.DettaglioLinee
                    w.WriteStartElement("DettaglioLinee")
                    Value(w, "NumeroLinea", l.NumeroLinea)
                    Value(w, "Descrizione", l.Descrizione)
                    Value(w, "Quantita", l.Quantita)
                    Value(w, "PrezzoUnitario", l.PrezzoUnitario)
                    Value(w, "PrezzoTotale", l.PrezzoTotale)
                    Value(w, "AliquotaIVA", l.AliquotaIVA)
                    Value(w, "Natura", l.Natura)
                    w.WriteEndElement()
                Next
                For Each r In s.DatiRiepilogo
                    w.WriteStartElement("DatiRiepilogo")
                    Value(w, "AliquotaIVA", r.AliquotaIVA)
                    Value(w, "Natura", r.Natura)
                    Value(w, "ImponibileImporto", r.ImponibileImporto)
                    Value(w, "Imposta", r.Imposta)
                    Value(w, "EsigibilitaIVA", r.EsigibilitaIVA)
                    Value(w, "RiferimentoNormativo", r.RiferimentoNormativo)
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            End If
            For Each p In b.DatiPagamento
                w.WriteStartElement("DatiPagamento")
                Value(w, "CondizioniPagamento", p.CondizioniPagamento)
                For Each dp In p.DettaglioPagamento
                    w.WriteStartElement("DettaglioPagamento")
                    Value(w, "ModalitaPagamento", dp.ModalitaPagamento)
                    Value(w, "DataScadenzaPagamento", dp.DataScadenzaPagamento)
                    Value(w, "ImportoPagamento", dp.ImportoPagamento)
                    Value(w, "IBAN", dp.IBAN)
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            Next
            w.WriteEndElement()
        End Sub

        Private Sub IdFiscale(ByVal w As XmlWriter, ByVal name As String, ByVal id As IdFiscaleType)
            If id Is Nothing Then Return
            w.WriteStartElement(name)
            Value(w, "IdPaese", id.IdPaese)
            Value(w, "IdCodice", id.IdCodice)
            w.WriteEndElement()
        End Sub

        Private Sub Anagrafica(ByVal w As XmlWriter, ByVal a As AnagraficaType)
            If a Is Nothing Then Return
            w.WriteStartElement("Anagrafica")
            Value(w, "Denominazione", a.Denominazione)
            Value(w, "Nome", a.Nome)
            Value(w, "Cognome", a.Cognome)
            w.WriteEndElement()
        End Sub

        Private Sub Indirizzo(ByVal w As XmlWriter, ByVal i As IndirizzoType)
            If i Is Nothing Then Return
            w.WriteStartElement("Sede")
            Value(w, "Indirizzo", i.Indirizzo)
            Value(w, "CAP", i.CAP)
            Value(w, "Comune", i.Comune)
            Value(w, "Provincia", i.Provincia)
            Value(w, "Nazione", i.Nazione)
            w.WriteEndElement()
        End Sub

        Private Sub Correlato(ByVal w As XmlWriter, ByVal name As String, ByVal d As DatiDocumentiCorrelatiType)
            w.WriteStartElement(name)
            Value(w, "IdDocumento", d.IdDocumento)
            Value(w, "Data", d.Data)
            Value(w, "CodiceCUP", d.CodiceCUP)
            Value(w, "CodiceCIG", d.CodiceCIG)
            w.WriteEndElement()
        End Sub

        Private Sub Value(ByVal w As XmlWriter, ByVal name As String, ByVal text As String)
            If text IsNot Nothing Then w.WriteElementString(name, text)
        End Sub
    End Class

End Namespace
