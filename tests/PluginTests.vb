Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports CalreVo.Kernel
Imports Interfaces
Imports Xunit

''' <summary>
''' The jobs, through IDirectPlanningPlugin as the example host finds and drives the plug-in.
''' </summary>
Public Class PluginTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random temporary
    ''' folder, deleted with all its contents in Dispose.
    ''' </summary>
    Private ReadOnly _Repertoire As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Repertoire, True)
    End Sub

    ''' <summary>
    ''' Builds the XML the same way the form does, so the form test can compare configurations as
    ''' whole strings.
    ''' </summary>
    Private Shared Function Config(sRepertoire As String, sNom As String) As String
        Return New claXmlStream().Serialiser(New claXMLConfigPlugin_Galrotor01 With {.Repertoire_Sortie = sRepertoire, .Nom_Fichier = sNom})
    End Function

    Private Function Plugin_EnService(sNom As String) As IDirectPlanningPlugin
        ' Single also asserts that exactly one plug-in is found beside the test assembly; an empty
        ' Message after Initialiser means the configuration was accepted.
        Dim oPlugin As IDirectPlanningPlugin = Hote.Trouver_Plugins().Single()
        oPlugin.Initialiser(Config(_Repertoire, sNom))
        Assert.Equal("", oPlugin.Message)
        Return oPlugin
    End Function

    Private Function Fichier(sNom As String) As String
        Return Path.Combine(_Repertoire, sNom)
    End Function

    <Fact>
    Public Sub Host_finds_the_plugin()
        Assert.IsType(Of claPlugin_Galrotor01)(Hote.Trouver_Plugins().Single())
    End Sub

    <Fact>
    Public Sub Export_writes_the_planned_tasks_by_the_rules()
        ' The name is given without an extension, yet the assertions below read export.txt.
        Dim oPlugin As IDirectPlanningPlugin = Plugin_EnService("export")
        oPlugin.Demarrer_Traitement({"1;B20-0100#1;True;2026-12-14 08:00;2026-12-14 12:00;OF1;1234567;P1",
                                     "2;A12-0040#3;True;2026-12-14 13:00;2026-12-14 17:00;OF2;98765;T2",
                                     "3;A12-0040#4;True;2026-12-15 08:00;2026-12-15 18:30;OF2;123;T2",
                                     "4;A10-0001;False;2026-12-15 08:00;2026-12-15 10:00;OF3;1234567;P1",
                                     "5;;True;2026-12-15 10:00;2026-12-15 11:00;;1234567;P1",
                                     "6;A11-0002-1;True;2026-12-16 08:00;2026-12-16 09:00;;1234567;P2",
                                     "7;E50-0003;True;2026-12-16 09:00;2026-12-16 10:00;;55555;F1"}.Select(AddressOf Hote.Lire_Tache).ToList())
        Assert.Equal("Le fichier d'export a été créé.", oPlugin.Message)
        ' Tasks 4 (not planned), 5 (no ERP identifier) and 6 (an ERP identifier with an extra
        ' segment) are left out. The remaining lines come sorted by ERP identifier, with the task
        ' identifier third. Task 7 has no order, so its fifth field is the default Date.
        Assert.Equal({"A12;0040;2;14/12/2026 13:00;15/12/2026;98765;T2;14/12/2026",
                      "A12;0040;3;15/12/2026 08:00;15/12/2026;0;T2;15/12/2026",
                      "B20;0100;1;14/12/2026 08:00;14/12/2026;12345;P1;14/12/2026",
                      "E50;0003;7;16/12/2026 09:00;01/01/0001;55555;F1;16/12/2026"}, File.ReadAllLines(Fichier("export.txt")))
        ' A rejected task is named in the debug file written next to the export file.
        Assert.Contains("A11-0002-1 Rejeté", File.ReadAllText(Fichier("export.txt.dbg")))
        ' The temporary file used while writing is gone once the export succeeds.
        Assert.False(File.Exists(Fichier("~$export.txt")))

        ' A second run replaces both files instead of appending, so task 6 from the first run no
        ' longer appears in the debug file.
        oPlugin.Demarrer_Traitement({Hote.Lire_Tache("8;F60-0004;True;2026-12-17 08:00;2026-12-17 09:00;;12345;P1")}.ToList())
        Assert.Equal({"F60;0004;8;17/12/2026 08:00;01/01/0001;12345;P1;17/12/2026"}, File.ReadAllLines(Fichier("export.txt")))
        Assert.DoesNotContain("A11-0002-1", File.ReadAllText(Fichier("export.txt.dbg")))

        oPlugin = Plugin_EnService("vide.txt")
        ' Every task here is filtered out, so the expected result is a message and no file at all.
        oPlugin.Demarrer_Traitement({"4;A10-0001;False;2026-12-15 08:00;2026-12-15 10:00;;1234567;P1",
                                     "6;A11-0002-1;True;2026-12-16 08:00;2026-12-16 09:00;;1234567;P2"}.Select(AddressOf Hote.Lire_Tache).ToList())
        Assert.StartsWith("Aucune tâche ne correspond", oPlugin.Message)
        Assert.False(File.Exists(Fichier("vide.txt")))
    End Sub

    <Fact>
    Public Sub Initialiser_says_why_the_configuration_is_refused()
        Dim oPlugin As IDirectPlanningPlugin = Hote.Trouver_Plugins().Single()
        ' Runs Initialiser and returns the resulting Message, so each refusal reason can be
        ' checked in one line.
        Dim Message = Function(sConfig As String)
                          oPlugin.Initialiser(sConfig)
                          Return oPlugin.Message
                      End Function
        Assert.StartsWith("Le répertoire n'est pas renseigné.", Message(Config("", "a.txt")))
        Assert.StartsWith("Ce répertoire n'existe pas.", Message(Config(Fichier("absent"), "a.txt")))
        Assert.Equal("Veuillez renseigner le nom du fichier", Message(Config(_Repertoire, "")))
        Assert.Equal("Le nom du fichier contient des caractères non autorisés", Message(Config(_Repertoire, "a/b.txt")))
        ' An unclosed root element makes the XML unreadable, which is reported as a loading error
        ' rather than a rule failure.
        Assert.StartsWith("Erreur chargement configuration : ", Message("<claXMLConfigPlugin_Galrotor01>"))
    End Sub

    <Fact>
    Public Sub Arreter_Traitement_stops_the_export_and_deletes_the_temp_file()
        Dim oPlugin As IDirectPlanningPlugin = Plugin_EnService("export.txt")
        ' Each task has its own order, so each one searches the whole list: the run lasts far longer than the stop.
        Dim lstTaches As List(Of Tache) = Enumerable.Range(1, 20000).Select(
            Function(i) Hote.Lire_Tache(i & ";A" & i & "-1;True;2026-12-14 08:00;2026-12-14 12:00;OF" & i & ";1234567;P1")).ToList()
        ' The export runs on another thread so the test can stop it while it is in progress.
        Dim oThread As New Thread(Sub() oPlugin.Demarrer_Traitement(lstTaches))
        oThread.Start()
        ' Polls until the temporary file shows that writing has begun; the IsAlive check ends the
        ' wait if the run finishes first.
        While oThread.IsAlive AndAlso Not File.Exists(Fichier("~$export.txt"))
            Thread.Sleep(1)
        End While
        ' The orderly stop is asked for, and the join waits until Demarrer_Traitement has returned
        ' before Message and the files are checked.
        oPlugin.Arreter_Traitement(False)
        oThread.Join()
        Assert.Equal("Le traitement a été interrompu. Le fichier d'export n'a pas été créé.", oPlugin.Message)
        Assert.False(File.Exists(Fichier("export.txt")))
        Assert.False(File.Exists(Fichier("~$export.txt")))
    End Sub

    <Fact>
    Public Sub Form_OK_gives_the_checked_configuration_and_Annuler_keeps_it()
        Dim oPlugin As IDirectPlanningPlugin = Hote.Trouver_Plugins().Single()
        ' The loop runs OK first, where "export" is expected to come back as "export.txt", then
        ' Cancel, where the configuration that was set must come back unchanged.
        For Each oBouton In {Tuple.Create(DialogResult.OK, "export.txt"), Tuple.Create(DialogResult.Cancel, "export")}
            Dim oForm As IDirectPlanningPluginForm = oPlugin.Creer_Formulaire_ConfigForm(Nothing)
            oForm.Configuration = Config(_Repertoire, "export")
            Dim frm As Form = CType(oForm, Form)
            ' Shown fires once the modal loop is running, so clicking the form's AcceptButton or
            ' CancelButton stands in for the user and lets ShowDialog return.
            AddHandler frm.Shown, Sub() If oBouton.Item1 = DialogResult.OK Then frm.AcceptButton.PerformClick() Else frm.CancelButton.PerformClick()
            Assert.Equal(oBouton.Item1, frm.ShowDialog())
            Assert.Equal(Config(_Repertoire, oBouton.Item2), oForm.Configuration)
        Next
    End Sub
End Class
