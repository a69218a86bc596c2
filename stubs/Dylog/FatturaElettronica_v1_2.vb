' Stand-in for the FatturaPA 1.2 invoice model of the Dylog library, which can't be had here: the 21 classes
' MileLor fills, with exactly the members it sets. FatturaPAManager.SaveFatturaPA_v1_2 writes them as XML.
Imports System.Collections.Generic

Namespace Global.FatturaElettronica_v1_2

    Public Class FatturaElettronicaType
        Public Property FatturaElettronicaHeader As FatturaElettronicaHeaderType
        Public Property versione As String
        Friend ReadOnly Bodies As New List(Of FatturaElettronicaBodyType)
        Public Sub AddFatturaElettronicaBody(ByVal body As FatturaElettronicaBodyType)
            Bodies.Add(body)
        End Sub
    End Class

    ''' <summary>
    ''' The FatturaPA 1.2 schema's header also allows RappresentanteFiscale,
    ''' TerzoIntermediarioOSoggettoEmittente and SoggettoEmittente blocks, but this class has no
    ''' members for them, so they can never be set here or written by SaveFatturaPA_v1_2.
    ''' </summary>
    Public Class FatturaElettronicaHeaderType
        Public Property DatiTrasmissione As DatiTrasmissioneType
        Public Property CedentePrestatore As CedentePrestatoreType
        Public Property CessionarioCommittente As CessionarioCommittenteType
    End Class

    Public Class DatiTrasmissioneType
        Public Property IdTrasmittente As IdFiscaleType
        Public Property ProgressivoInvio As String
        Public Property FormatoTrasmissione As String
        Public Property CodiceDestinatario As String
        Public Property ContattiTrasmittente As ContattiTrasmittenteType
        Public Property PECDestinatario As String
    End Class

    Public Class IdFiscaleType
        Public Property IdPaese As String
        Public Property IdCodice As String
    End Class

    ''' <summary>
    ''' This class has no members, while the FatturaPA 1.2 schema gives ContattiTrasmittente
    ''' optional Telefono and Email children. Setting any instance therefore only makes the writer
    ''' emit an empty ContattiTrasmittente element.
    ''' </summary>
    Public Class ContattiTrasmittenteType
    End Class

    Public Class CedentePrestatoreType
        Public Property DatiAnagrafici As DatiAnagraficiCedenteType
        Public Property Sede As IndirizzoType
    End Class

    Public Class DatiAnagraficiCedenteType
        Public Property IdFiscaleIVA As IdFiscaleType
        Public Property Anagrafica As AnagraficaType
        Public Property RegimeFiscale As String
    End Class

    Public Class AnagraficaType
        Public Property Denominazione As String
        Public Property Nome As String
        Public Property Cognome As String
    End Class

    Public Class IndirizzoType
        Public Property Indirizzo As String
        Public Property CAP As String
        Public Property Comune As String
        Public Property Provincia As String
        Public Property Nazione As String
    End Class

    Public Class CessionarioCommittenteType
        Public Property DatiAnagrafici As DatiAnagraficiCessionarioType
        Public Property Sede As IndirizzoType
    End Class

    Public Class DatiAnagraficiCessionarioType
        Public Property IdFiscaleIVA As IdFiscaleType
        Public Property CodiceFiscale As String
        Public Property Anagrafica As AnagraficaType
    End Class

    Public Class FatturaElettronicaBodyType
        Public Property DatiGenerali As DatiGeneraliType
        Public Property DatiBeniServizi As DatiBeniServiziType
        Friend ReadOnly DatiPagamento As New List(Of DatiPagamentoType)
        Public Sub AddDatoPagamento(ByVal dato As DatiPagamentoType)
            DatiPagamento.Add(dato)
        End Sub
    End Class

    Public Class DatiGeneraliType
        Public Property DatiGeneraliDocumento As DatiGeneraliDocumentoType
        Friend ReadOnly DatiContratto As New List(Of DatiDocumentiCorrelatiType)
        Friend ReadOnly DatiFattureCollegate As New List(Of DatiDocumentiCorrelatiType)
        Public Sub AddDatoContratto(ByVal dato As DatiDocumentiCorrelatiType)
            DatiContratto.Add(dato)
        End Sub
        Public Sub AddDatoFattureCollegate(ByVal dato As DatiDocumentiCorrelatiType)
            DatiFattureCollegate.Add(dato)
        End Sub
    End Class

    Public Class DatiGeneraliDocumentoType
        Public Property TipoDocumento As String
        Public Property Divisa As String
        Public Property Data As String
        Public Property Numero As String
        Public Property DatiBollo As DatiBolloType
        Public Property ImportoTotaleDocumento As String
        Friend ReadOnly Causale As New List(Of String)
        Public Sub AddCausale(ByVal testo As String)
            Causale.Add(testo)
        End Sub
    End Class

    Public Class DatiDocumentiCorrelatiType
        Public Property IdDocumento As String
        Public Property Data As String
        Public Property CodiceCUP As String
        Public Property CodiceCIG As String
    End Class

    Public Class DatiBolloType
        Public Property BolloVirtuale As String
        Public Property ImportoBollo As String
    End Class

    Public Class DatiBeniServiziType
        Friend ReadOnly DettaglioLinee As New List(Of DettaglioLineeType)
        Friend ReadOnly DatiRiepilogo As New List(Of DatiRiepilogoType)
        Public Sub AddDettaglioLinee(ByVal linea As DettaglioLineeType)
            DettaglioLinee.Add(linea)
        End Sub
        Public Sub AddDatiRiepilogo(ByVal riepilogo As DatiRiepilogoType)
            DatiRiepilogo.Add(riepilogo)
        End Sub
    End Class

    Public Class DettaglioLineeType
        Public Property NumeroLinea As String
        Public Property Descrizione As String
        Public Property Quantita As String
        Public Property PrezzoUnitario As String
        Public Property PrezzoTotale As String
        Public Property AliquotaIVA As String
        Public Property Natura As String
    End Class

    Public Class DatiRiepilogoType
        Public Property AliquotaIVA As String
        Public Property Natura As String
        Public Property ImponibileImporto As String
        Public Property Imposta As String
        Public Property EsigibilitaIVA As String
        Public Property RiferimentoNormativo As String
    End Class

    Public Class DatiPagamentoType
        Public Property CondizioniPagamento As String
        Friend ReadOnly DettaglioPagamento As New List(Of DettaglioPagamentoType)
        Public Sub AddDettaglioPagamento(ByVal dettaglio As DettaglioPagamentoType)
            DettaglioPagamento.Add(dettaglio)
        End Sub
    End Class

    Public Class DettaglioPagamentoType
        Public Property ModalitaPagamento As String
        Public Property DataScadenzaPagamento As String
        Public Property ImportoPagamento As String
        Public Property IBAN As String
    End Class

End Namespace
