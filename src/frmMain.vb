' Runs one of four data conversion routines, chosen either by the first command-line argument when
' the form loads or by the checked radio button when OK is clicked. Both paths set mblnSilent
' before calling the routine, so the routine can see whether it was started from the command line.
' A recognized argument runs its routine with the form hidden and then closes the form. An unknown
' argument leaves the form visible for interactive use.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    ' Costanti.
    Private Const CMD_ACE2SQLCE As String = "ACE2SQLCE"
    ''' <summary>
    ''' Command keywords are matched case-insensitively, because both sides are uppercased before
    ''' comparison, so "ace2sqlce_showerr" selects this entry.
    ''' </summary>
    Private Const CMD_ACE2SQLCE_SHOWERR As String = "ACE2SQLCE_SHOWERR"
    Private Const CMD_ANAG_CNV As String = "ANAG_CNV"
    Private Const CMD_700v5v6 As String = "700v5v6"
    Private Const CMD_710v2v3 As String = "710v2v3"
    Private Const ECARCH_INI_NAME As String = "EcArch.ini"
    Private Const ECARCH_US_FOLDER As String = "US_ARCH"
    ''' <summary>
    ''' The extensions are joined onto the base names below, so ECARCH_USDB_NAME_ACE is
    ''' "USLibrary.data" and ECARCH_USDB_NAME_SQLCE is "ECLibrary.sdf".
    ''' </summary>
    Private Const DB_EXTENSION_ACE As String = ".data"
    Private Const DB_EXTENSION_SQLCE As String = ".sdf"
    Private Const ECARCH_USDB_NAME_ACE As String = "USLibrary" & DB_EXTENSION_ACE
    Private Const ECARCH_USDB_NAME_SQLCE As String = "ECLibrary" & DB_EXTENSION_SQLCE
    Private DB_PASSWORD As String = "DB_PASSWORD_PLACEHOLDER"
    Private Const DB_PASSWORD_MDB As String = "MDB_PASSWORD_PLACEHOLDER"
    Private Const OLEDB_PROVIDER_ACE As String = "Microsoft.ACE.OLEDB.12.0"
    Private Const OLEDB_PROVIDER_SQLCE As String = "Microsoft.SQLSERVER.CE.OLEDB.4.0"

    ' Ritorna la versione preferenze corrente.
    Private Const DB_CURRENT_VERSION As String = "2.14"

    '   Storico versioni database.
    Private Const DB_VERSION_2_14 As String = "2.14"
    ''' <summary>
    ''' Version strings are not zero-padded, so "2.9" and "2.10" differ in length and do not sort
    ''' numerically as text.
    ''' </summary>
    Private Const DB_VERSION_2_13 As String = "2.13"
    Private Const DB_VERSION_2_12 As String = "2.12"
    Private Const DB_VERSION_2_11 As String = "2.11"
    Private Const DB_VERSION_2_10 As String = "2.10"
    Private Const DB_VERSION_29 As String = "2.9"
    Private Const DB_VERSION_28 As String = "2.8"
    Private Const DB_VERSION_27 As String = "2.7"


    ' Bitmask combustibile.
    Private Const COMBUSTIBILE_METANO_BIT As Integer = 1
    ''' <summary>
    ''' Each fuel flag is a distinct power of two, so flags combine with Or; for example METANO Or
    ''' GASOLIO gives 1 + 8 = 9.
    ''' </summary>
    Private Const COMBUSTIBILE_PROPANO_BIT As Integer = 2
    Private Const COMBUSTIBILE_BUTANO_BIT As Integer = 4
    Private Const COMBUSTIBILE_GASOLIO_BIT As Integer = 8
    Private Const COMBUSTIBILE_GPL_BIT As Integer = 16
    Private Const COMBUSTIBILE_LEGNAME_BIT As Integer = 32
    Private Const COMBUSTIBILE_OLIO_BIT As Integer = 64
    Private Const COMBUSTIBILE_PELLET_BIT As Integer = 128
    Private Const COMBUSTIBILE_CARBONE_BIT As Integer = 256
    Private Const COMBUSTIBILE_BIODIESEL_BIT As Integer = 512
    ''' <summary>
    ''' ALTRO (bit 29) and EN_ELETTRICA (bit 30) sit far above BIODIESEL (bit 9) and leave the bits
    ''' between them unused.
    ''' </summary>
    Private Const COMBUSTIBILE_ALTRO_BIT As Integer = &H20000000
    Private Const COMBUSTIBILE_EN_ELETTRICA_BIT As Integer = &H40000000

    Private Const ID_DITTA_DUMMY As Integer = -1

    Private Const MEMO_FIELD_MAX_LEN As Integer = 3000

    ''' <summary>
    ''' Table names come mostly as PAGINEn/DATIn+1 pairs per numbered section, some followed by
    ''' extra detail tables, and the list ends with "Versione".
    ''' </summary>
    Private astrTables() As String = {"DITTE0", "PAGINE100", "DATI101", "PAGINE200", "DATI201", "PAGINE300", "DATI301", _
"PAGINE400", "DATI401", "PAGINE500", "DATI501", "SPESSORI502", "PAGINE600", "DATI601", "CURVE602", "PUNTI603", "COEFFICIENTI604", _
"PAGINE700", "DATI701", _
"PAGINE800", "DATI801", _
"PAGINE900", "DATI901", _
"PAGINE1000", "DATI1001", _
"PAGINE1100", "DATI1101", _
"PAGINE1200", "DATI1201", _
"PAGINE1300", "DATI1301", _
"PAGINE1400", "DATI1401", _
"PAGINE1500", "DATI1501", "GIRI1502", _
"PAGINE1600", "DATI1601", "DETTAGLI1602", _
"PAGINE1700", "DATI1701", "LINK_IMPIEGHI", _
"PAGINE1900", "DATI1901", _
"PAGINE2000", "DATI2001", "FLUIDI2002", _
"PAGINE2100", "DATI2101", "TUBAZIONI2102", "ROTOLI2103", _
"PAGINE2200", "DATI2201", "IMMAGINI2203", "PREFERITI2204", _
"PAGINE2300", "DATI2301", "DETTAGLI2302", "FREQUENZE2303", _
"PAGINE2400", "DATI2401", _
"PAGINE2500", "DATI2501", _
"PAGINE2600", "DATI2601", _
"PAGINE2700", "DATI2701", _
"PAGINE2800", "DATI2801", _
"PAGINE2900", "DATI2901", _
"PAGINE3000", "DATI3001", _
"PAGINE3100", "DATI3101", "CONDRIF3102", _
"Versione"}

    Private mstrArchUsPath As String = ""
    Private mstrError As String = String.Empty
    Private mobjErrData As Valvano.EcDataObj.eDataErr
    ''' <summary>
    ''' Set before every conversion call: the OK button always sets it to False, and the command
    ''' line sets it to True for every keyword except ACE2SQLCE_SHOWERR.
    ''' </summary>
    Private mblnSilent As Boolean = False

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents optAnagrafica As System.Windows.Forms.RadioButton
    Friend WithEvents optAccess2SqlCe As System.Windows.Forms.RadioButton
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents optEC700v5v6 As System.Windows.Forms.RadioButton
    Friend WithEvents optEC710v2v3 As System.Windows.Forms.RadioButton

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shows a wait cursor and disables OK while the chosen conversion runs, then restores both.
    ''' Select Case True runs only the first checked option, and if no option is checked nothing
    ''' runs.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Cursor = Cursors.WaitCursor
        Me.cmdOK.Enabled = False
        mblnSilent = False
        Select Case True
            Case optAccess2SqlCe.Checked
                ArchiviAccess2SqlCe()
                MsgBox("Operazione terminata.")
            Case optAnagrafica.Checked
                ' Unlike the other three branches, this one is not followed by a completion
                ' message box.
                ImportaAnagrafica(True)
            Case optEC700v5v6.Checked
                EC700UsFileV5toV6()
                MsgBox("Operazione terminata.")
            Case optEC710v2v3.Checked
                EC710V2toV3()
                MsgBox("Operazione terminata.")
        End Select
        Me.Cursor = Cursors.Default
        Me.cmdOK.Enabled = True

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim blnOk As Boolean

        ' Without arguments the form opens normally and waits for the OK button.
        If My.Application.CommandLineArgs.Count > 0 Then
            ' The form is hidden before dispatch, so a command-line run shows no window unless the
            ' keyword is unrecognized.
            Me.Visible = False
            blnOk = True
            ' Only the first argument is examined, and any further arguments are ignored.
            Select Case My.Application.CommandLineArgs(0).ToUpper
                Case CMD_ACE2SQLCE.ToUpper
                    mblnSilent = True
                    ArchiviAccess2SqlCe()
                Case CMD_ACE2SQLCE_SHOWERR.ToUpper
                    mblnSilent = False
                    ArchiviAccess2SqlCe()
                Case CMD_ANAG_CNV.ToUpper
                    mblnSilent = True
                    ImportaAnagrafica(False)
                Case CMD_700v5v6.ToUpper
                    mblnSilent = True
                    EC700UsFileV5toV6()
                Case CMD_710v2v3.ToUpper
                    mblnSilent = True
                    EC710V2toV3()
                Case Else
                    blnOk = False
            End Select
            ' ###
            ' ### Fine.
            If blnOk = True Then
                ' Closes the form only after a recognized keyword's routine has returned.
                Me.Close()
            Else
                Me.Visible = True
            End If
        End If
    End Sub


End Class
