' STAND-IN for the production-planning host program, which is not rebuilt: it does the host's part
' for the plug-in and no more (find and create the plug-ins, configure, export, stop).
'   Hote.exe                                   lists the plug-ins found beside it
'   Hote.exe config <config.xml>               shows a plug-in's configuration form
'   Hote.exe export <config.xml> <taches.csv>  exports the tasks of the file
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Interfaces

Public Module Hote

    ''' <summary>
    ''' With no arguments, every plug-in found is listed and 0 is returned. Otherwise the command
    ''' runs on the first plug-in found. The exit code is 0 when the command ran, 1 when Initialiser
    ''' refused the configuration, and 2 for an unknown command.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Dim lstPlugins As List(Of IDirectPlanningPlugin) = Trouver_Plugins()
        If args.Length = 0 Then
            For Each oPlugin As IDirectPlanningPlugin In lstPlugins
                ' TypePlugin and Declencheur are SByte in the contract, so they are cast to their
                ' enums to print names rather than numbers.
                Console.WriteLine("{0} {1} [{2}] {3} - {4}, {5}", oPlugin.Libelle, oPlugin.Version, oPlugin.GUID,
                                  oPlugin.Description, CType(oPlugin.TypePlugin, eTypePlugin), CType(oPlugin.Declencheur, eDeclencheurPlugin))
            Next
            Return 0
        End If
        ' When several plug-ins sit beside the host, only the first in the order the folder and
        ' type enumeration give them is used.
        Dim oPluginChoisi As IDirectPlanningPlugin = lstPlugins.First()
        Select Case args(0)
            Case "config" : Configurer(oPluginChoisi, args(1))
            Case "export" : Return Exporter(oPluginChoisi, args(1), args(2))
            Case Else
                Console.Error.WriteLine("Usage : Hote.exe [config <config.xml> | export <config.xml> <taches.csv>]")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>Creates each class that implements IDirectPlanningPlugin in the DLLs of the host's own folder.</summary>
    Public Function Trouver_Plugins() As List(Of IDirectPlanningPlugin)
        Dim lstPlugins As New List(Of IDirectPlanningPlugin)
        ' Every DLL in the executable's folder is loaded, the contract DLL included, and only
        ' public (exported) types are considered.
        For Each sDll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            For Each oType As Type In Assembly.LoadFrom(sDll).GetExportedTypes()
                ' Interfaces and abstract classes are skipped because Activator.CreateInstance
                ' cannot build them; the classes kept need a public parameterless constructor.
                If oType.IsClass AndAlso Not oType.IsAbstract AndAlso GetType(IDirectPlanningPlugin).IsAssignableFrom(oType) Then
                    lstPlugins.Add(CType(Activator.CreateInstance(oType), IDirectPlanningPlugin))
                End If
            Next
        Next
        Return lstPlugins
    End Function

    Private Sub Configurer(oPlugin As IDirectPlanningPlugin, sFichierConfig As String)
        Dim oParent As Form = Nothing
        Dim oForm As IDirectPlanningPluginForm = oPlugin.Creer_Formulaire_ConfigForm(oParent)
        ' An existing file's XML is handed to the form so it opens on the current values; with no
        ' file the form keeps its own defaults.
        If File.Exists(sFichierConfig) Then oForm.Configuration = File.ReadAllText(sFichierConfig)
        ' Only OK writes the file, and what is written is the configuration the form checked;
        ' Cancel leaves the file as it was.
        If CType(oForm, Form).ShowDialog() = DialogResult.OK Then File.WriteAllText(sFichierConfig, oForm.Configuration)
    End Sub

    Private Function Exporter(oPlugin As IDirectPlanningPlugin, sFichierConfig As String, sFichierTaches As String) As Integer
        oPlugin.Initialiser(File.ReadAllText(sFichierConfig))
        ' A non-empty Message after Initialiser means the configuration was refused, so no task is
        ' read.
        If oPlugin.Message <> String.Empty Then
            Console.WriteLine(oPlugin.Message)
            Return 1
        End If
        ' Blank lines are skipped; any other malformed line throws here, before the plug-in is
        ' started.
        Dim lstTaches As List(Of Tache) = File.ReadAllLines(sFichierTaches).Where(Function(l) l.Trim() <> String.Empty).Select(AddressOf Lire_Tache).ToList()
        ' The export runs on its own thread so this one can wait with a time limit while Ctrl+C
        ' can still reach the plug-in.
        Dim oThread As New Thread(Sub() oPlugin.Demarrer_Traitement(lstTaches))
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               ' Cancelling the key press keeps the process alive,
                                               ' so the plug-in gets an orderly stop and its final
                                               ' Message is still printed.
                                               e.Cancel = True
                                               oPlugin.Arreter_Traitement(False)
                                           End Sub
        oThread.Start()
        ' Delai_Execution_Maximum is read as seconds; past it the plug-in is told to stop at once,
        ' then the join without a limit makes sure Message is read only after the work has ended.
        If Not oThread.Join(TimeSpan.FromSeconds(oPlugin.Delai_Execution_Maximum)) Then
            oPlugin.Arreter_Traitement(True)
            oThread.Join()
        End If
        Console.WriteLine(oPlugin.Message)
        Return 0
    End Function

    ''' <summary>Identifiant;Identifiant_ERP;Tache_Planifiee;Date_Debut_Tache;Date_Fin_Tache;OF code;Zone_Configurable_7;Zone_Configurable_2</summary>
    Public Function Lire_Tache(sLigne As String) As Tache
        ' Fields are split on ';' in the order of the summary, so a line needs at least eight
        ' fields. For example, "5;;True;...;;1234567;P1" gives an empty ERP identifier and no
        ' order.
        Dim arrChamps() As String = sLigne.Split(";"c)
        ' CBool accepts "True"/"False", and both dates must match "yyyy-MM-dd HH:mm" exactly in
        ' the invariant culture, or a FormatException is thrown.
        Dim oTache As New Tache With {
            .Identifiant = CInt(arrChamps(0)),
            .Identifiant_ERP = arrChamps(1),
            .Tache_Planifiee = CBool(arrChamps(2)),
            .Date_Debut_Tache = Date.ParseExact(arrChamps(3), "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture),
            .Date_Fin_Tache = Date.ParseExact(arrChamps(4), "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture),
            .Zone_Configurable_7 = arrChamps(6),
            .Zone_Configurable_2 = arrChamps(7)}
        ' An empty order code leaves the order level unset, so Entite returns Nothing for it
        ' rather than an empty entity.
        If arrChamps(5) <> String.Empty Then
            oTache.Entite(eNiveauEntite.ORDRE_FABRICATION) = New TacheEntite With {.Code = arrChamps(5), .EstValide = True}
        End If
        Return oTache
    End Function

End Module
