Imports CalreVo.Kernel
Imports Interfaces

''' <summary>
''' Configuration form: output folder and file name, checked by the plug-in on OK.
''' </summary>
Public Class frmConfigPlugin_Galrotor01
    Implements IDirectPlanningPluginForm

    ''' <summary>
    ''' Holds the XML the host set, replaced only by a configuration that passed the check on OK;
    ''' Cancel therefore gives back exactly what was set.
    ''' </summary>
    Private _Configuration As String = String.Empty

    ''' <summary>
    ''' The configuration XML: set by the host before the form is shown, the checked one after OK.
    ''' </summary>
    Public Property Configuration As String Implements IDirectPlanningPluginForm.Configuration
        Get
            Return _Configuration
        End Get
        Set(value As String)
            _Configuration = value
            ' A blank value leaves a freshly built configuration object, so the text boxes show
            ' its defaults; otherwise Deserialiser replaces the object through its ByRef argument.
            Dim oXMLConfig As New claXMLConfigPlugin_Galrotor01
            If Not String.IsNullOrWhiteSpace(value) Then Call New claXmlStream().Deserialiser(value, oXMLConfig)
            txtRepertoire.Text = oXMLConfig.Repertoire_Sortie
            txtNomFichier.Text = oXMLConfig.Nom_Fichier
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnParcourir_Click(sender As Object, e As EventArgs) Handles btnParcourir.Click
        ' The folder dialog opens on the folder already typed, and Using disposes it after use.
        Using oDialog As New FolderBrowserDialog With {.SelectedPath = txtRepertoire.Text}
            If oDialog.ShowDialog(Me) = DialogResult.OK Then txtRepertoire.Text = oDialog.SelectedPath
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim oXMLConfig As New claXMLConfigPlugin_Galrotor01 With {
            .Repertoire_Sortie = txtRepertoire.Text,
            .Nom_Fichier = txtNomFichier.Text}
        Dim oPlugin As New claPlugin_Galrotor01
        ' The check is done by a new plug-in instance and may amend the object: the tests expect a
        ' name of "export" to come back as "export.txt". On failure DialogResult stays unset, so
        ' the form stays open for correction.
        If Not oPlugin.Controler_Configuration(oXMLConfig) Then
            MessageBox.Show(Me, oPlugin.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        _Configuration = New claXmlStream().Serialiser(oXMLConfig)
        ' Setting DialogResult closes the modal form and makes ShowDialog return OK.
        DialogResult = DialogResult.OK
    End Sub
End Class
