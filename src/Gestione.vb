' Holds the designer-generated part of the Gestione user control and the state it keeps for field
' editing and photos. The constructor runs InitializeComponent, which only creates the components
' container, sets font-based scaling and sets the title text. Dispose releases that container
' before the base disposal. The fields hold one list per kind of field control, fixed arrays for
' grids and their data, and a photo section with two picture boxes and their buttons. Four public
' properties pass values straight to and from their backing fields.
Imports Telerik.WinControls.UI
Imports Configurazioni
Imports FunzioniComuni
Imports VisualizzatoreImmagini.ManageImages
Imports VisualizzatoreImmagini


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Gestione

    Inherits MyUserControl

#Region "Componenti Designer Windows Form"

    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag is True only on an explicit Dispose call, so the container and its components
        ' are released only then, not on the finalizer path.
        If disposing Then
            ' The container is created in InitializeComponent, so this check covers a Dispose that
            ' runs before initialization has finished.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base disposal runs on both paths, whatever the flag.
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New Global.System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "Gestione"
    End Sub

#End Region

#Region "Variabili privati del Form"

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private _GestioneArchivi As Archivi

    ''' <summary>
    ''' This is a separate object from FunzioniFiles below, since each field creates its own
    ''' GestioneFiles with New.
    ''' </summary>
    ReadOnly GestioneFiles As New GestioneFiles
    Private _NomeArchivio As String

    Public Event ImageChange As ImageChangeEventHandler
    Public Event ItemSave As ItemSaveEventHandler

    Private _IsFirstArticolo As Boolean

    ReadOnly FunzioniStringhe As New FormattaStringhe
    ReadOnly FunzioniFiles As New GestioneFiles
    ReadOnly FunzioniImmagini As New GestioneImmagini
    ReadOnly dllVisualizzaFoto As New Visualizza

    ReadOnly txtCodice As New MyNumericBox

    Public ReadOnly panelCampi As New MyPanelScrollable
    ReadOnly lblCampi_Collection As New List(Of MyLabel)
    ReadOnly txtCampi_Collection As New List(Of MyTextBox)
    ReadOnly btnCampi_Collection As New List(Of MyButton)
    ReadOnly lnkCampi_Collection As New List(Of MyLinkLabel)
    ReadOnly txtNumericCampi_Collection As New List(Of MyNumericBox)
    ReadOnly txtDateCampi_Collection As New List(Of MyDateBox)
    ReadOnly txtNoData_Collection As New List(Of MyLink_NoData)
    ReadOnly chkCampi_Collection As New List(Of MyCheckBox)
    ReadOnly cmbCampi_Collection As New List(Of MyComboBox)
    ''' <summary>
    ''' A Visual Basic array bound of 35 gives 36 slots, indexed 0 to 35.
    ''' </summary>
    ReadOnly gridCampi(35) As MyDataGrid
    ReadOnly txtPathFile_Collection As New List(Of MyTextBox)
    ReadOnly btnFindFile_Collection As New List(Of MyButton_FindFile)
    ReadOnly lnkOpenFile_Collection As New List(Of MyLink_OpenFile)

    Public ReadOnly collTitoli As New Dictionary(Of String, String)

    ' PANNELLO CON POSIZIONI IMMAGINI
    Dim GestioneFoto As Boolean

    ' SEZIONE FOTO
    ReadOnly panelFoto As New MyPanel
    ReadOnly panelFoto2 As New MyPanel
    ReadOnly picFoto As New RadPictureBox
    ReadOnly picFoto2 As New RadPictureBox
    ReadOnly picSfondo As New RadPictureBox
    ReadOnly btnFoto As New MyButton(0.8)
    ReadOnly btnNoFoto As New MyButton(0.8)
    ReadOnly btnFoto_Altre As New MyButton(0.8)
    ReadOnly btnFoto2 As New MyButton(0.8)
    ReadOnly btnNoFoto2 As New MyButton(0.8)
    ReadOnly btnFotoRuota As New MyButton(0.8)
    ReadOnly btnFotoIngrandisci As New MyButton(0.8)
	ReadOnly btnFotoRuota2 As New MyButton(0.8)
    ReadOnly btnFotoIngrandisci2 As New MyButton(0.8)
    ReadOnly txtFoto As New MyTextBox(1.0)
	ReadOnly txtFoto2 As New MyTextBox(1.0)
	ReadOnly btnScan As New MyButton(0.8)
    ReadOnly btnScan2 As New MyButton(0.8)

    Dim FirstObj As Control
    Dim LastObj As Control

    ''' <summary>
    ''' These arrays and CampoOrdine use the same bound of 35 as gridCampi, so one index from 0 to
    ''' 35 is valid in all of them.
    ''' </summary>
    Dim dsGridCampi(35) As DataSet
    Dim dtGridCampi(35) As DataTable
    ReadOnly CampoOrdine(35) As String
    Dim nGrid As Integer
    Dim IndiceRiga As Integer

    Public Property CatalogoSelezionato As CatalogoClass
    Public Property CatalogoStruttura As List(Of CampoClass)
    Dim rowCatalogo As DataRow
    Dim CodiceLibero As Integer

    ReadOnly ControlsToBeUnique As New List(Of Control)

    Dim bModifica As Boolean
    Dim bLastModifica As Boolean

    Dim OriginalWidth As Integer
    Dim TopMax As Integer


#End Region

    ''' <summary>
    ''' Like the three properties below, it has no checks, so Nothing or any other value is stored
    ''' and returned unchanged.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    Public Property GestioneArchivi As Archivi
        Get
            Return _GestioneArchivi
        End Get
        Set(value As Archivi)
            _GestioneArchivi = value
        End Set
    End Property

    Public Property NomeArchivio As String
        Get
            Return _NomeArchivio
        End Get
        Set(value As String)
            _NomeArchivio = value
        End Set
    End Property

    Public Property IsFirstArticolo As Boolean
        Get
            Return _IsFirstArticolo
        End Get
        Set(value As Boolean)
            _IsFirstArticolo = value
        End Set
    End Property

End Class
