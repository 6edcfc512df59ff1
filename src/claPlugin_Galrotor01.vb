' Exports planned tasks to a semicolon-separated UTF-8 text file for GALROTOR. Initialiser loads
' and checks the XML configuration and sets the status. Demarrer_Traitement then runs
' f_Traitement, which keeps tasks with an ERP identifier that are planned, sorts them by that
' identifier and writes one row per task through f_Traiter_Tache into a "~$" temporary file. When
' the run ends, the temporary file is renamed to the final name and a ".dbg" log of the run is
' written beside it. The methods share _sw, _blnFichier_Ouvert, _Message, _Statut and _strDebug,
' and a run needs a successful Initialiser first, because that is where the debug buffer is
' created.
Imports System.IO
Imports System.Text
Imports CalreVo.Kernel
Imports Interfaces

Public Class claPlugin_Galrotor01
    Implements IDirectPlanningPlugin

#Region "Variables"
    ''' <summary>
    ''' Replaced by f_Charger_Configuration on each Initialiser and by Controler_Configuration, so
    ''' it always holds the last configuration loaded or checked.
    ''' </summary>
    Private _oXMLConfig As New claXMLConfigPlugin_Galrotor01
    ''' <summary>
    ''' Created only when the first accepted row is written; _blnFichier_Ouvert tells the rest of
    ''' the run whether it exists and must be closed.
    ''' </summary>
    Private _sw As CalreVo.Kernel.claCsvStreamWriter
    Private _Date_limite As Date
    Private _Message As String = String.Empty
    ''' <summary>
    ''' Inutilise until the configuration passes its checks, EnService after that, and Erreur after
    ''' any failure reported through _Message.
    ''' </summary>
    Private _Statut As eStatutActivationPlugin = eStatutActivationPlugin.Inutilise
    Private _FilePathTemp As String = String.Empty
    Private _FilePathFinal As String = String.Empty
    Private _FileNameFinal As String = String.Empty
    ''' <summary>
    ''' Set by Arreter_Traitement and reset at the start of each run; the loop reads it once per
    ''' task.
    ''' </summary>
    Private _blnArret_Demande As Boolean = False
    Private _blnFichier_Ouvert As Boolean = False
    Private _strDebug As StringWriter

    Private Const FORMAT_DATE_LIGNE As String = "dd/MM/yyyy HH:mm"
    Private Const FORMAT_DATE_LIGNE_OF As String = "dd/MM/yyyy"
    Private Const VERSION_PLUGIN As String = "1.0.0"
#End Region


#Region "Interface IPlugin"
    Public ReadOnly Property Description() As String Implements Interfaces.IDirectPlanningPlugin.Description
        Get
            Return "Création d'un fichier d'interface pour GALROTOR"
        End Get
    End Property

    Public ReadOnly Property GUID() As String Implements Interfaces.IDirectPlanningPlugin.GUID
        Get
            Return "5E738573-1DC4-4581-B16E-5CA634121700"
        End Get
    End Property

    Public ReadOnly Property Libelle() As String Implements Interfaces.IDirectPlanningPlugin.Libelle
        Get
            Return "Retour GALROTOR"
        End Get
    End Property

    Public ReadOnly Property TypePlugin As SByte Implements IDirectPlanningPlugin.TypePlugin
        Get
            Return Interfaces.eTypePlugin.Export_Tache
        End Get
    End Property

    Public ReadOnly Property Declencheur As SByte Implements IDirectPlanningPlugin.Declencheur
        Get
            Return Interfaces.eDeclencheurPlugin.PMO_Temps_Tache
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements Interfaces.IDirectPlanningPlugin.Message
        Get
            Return _Message
        End Get
    End Property

    Public ReadOnly Property Version() As String Implements Interfaces.IDirectPlanningPlugin.Version
        Get
            Return VERSION_PLUGIN
        End Get
    End Property

    Public ReadOnly Property Delai_Execution_Maximum As Integer Implements IDirectPlanningPlugin.Delai_Execution_Maximum
        Get
            Return 3600 '1heure
        End Get
    End Property

    Public Function Creer_Formulaire_ConfigForm(ByRef Formulaire_Parent As Form) As IDirectPlanningPluginForm Implements IDirectPlanningPlugin.Creer_Formulaire_ConfigForm
        Return New frmConfigPlugin_Galrotor01
    End Function

    Public Sub Initialiser(p_config As String) Implements IDirectPlanningPlugin.Initialiser
        ' Status is reset before loading, so a failed load or check leaves the plugin Inutilise,
        ' with the reason in _Message.
        _Statut = eStatutActivationPlugin.Inutilise : _Message = String.Empty
        If Not f_Charger_Configuration(p_config) Then
            Exit Sub
        Else
            If Not f_Controler_Configuration() Then Exit Sub
        End If
        _Statut = eStatutActivationPlugin.EnService
        ' The debug buffer is created once per Initialiser and cleared at the start of each run, so
        ' each .dbg file holds that run only.
        _strDebug = New StringWriter
    End Sub

    Public Sub Demarrer_Traitement(ListeTaches As List(Of Interfaces.Tache)) Implements Interfaces.IDirectPlanningPlugin.Demarrer_Traitement
        _Message = String.Empty
        _blnArret_Demande = False
        Try
            ' Catches what f_Traitement does not guard itself, such as closing the writer,
            ' deleting files or writing the .dbg file.
            f_Traitement(ListeTaches)
        Catch ex As Exception
            _Statut = eStatutActivationPlugin.Erreur
            _Message = ex.Message
        End Try
    End Sub

    Public Sub Arreter_Traitement(Immediat As Boolean) Implements Interfaces.IDirectPlanningPlugin.Arreter_Traitement
        ' Immediat is not read; the flag is only seen before the next task, so a row already being
        ' written is finished.
        _blnArret_Demande = True
    End Sub

    Public Event PresenceElements As EventHandler Implements IDirectPlanningPlugin.PresenceElements

    Public Function Controler_Configuration(p_oXMLConfig As claXMLConfigPlugin_Galrotor01) As Boolean
        ' Replaces the plugin's own configuration with the object being checked, and
        ' f_Controler_Fichier may append ".txt" to its file name.
        _oXMLConfig = p_oXMLConfig
        Return f_Controler_Configuration()
    End Function
#End Region


#Region "Fonctions Privées"
    ''' <summary>
    ''' Fonction de filtre des tâches pour cette plugin
    ''' </summary>
    Private Function f_Filtrer_Tache(p_tache As Tache) As Boolean
        'Exclure toutes les tâches qui n'ont pas d'IDERP renseigné ou bien qui ne sont pas planifiées
        If String.IsNullOrWhiteSpace(p_tache.Identifiant_ERP) OrElse p_tache.Tache_Planifiee = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Algo principal du plugin
    ''' </summary>
    ''' <param name="ListeTaches">Tâches à traiter</param>
    Private Sub f_Traitement(ListeTaches As List(Of Tache))
        Dim otache As Tache = Nothing
        Dim derniereTacheOF As Tache = Nothing
        Dim DateFinOF As Date = Date.MinValue
        _blnFichier_Ouvert = False
        Try
            'Rechercher les propriétés du répertoire de sortie
            _FileNameFinal = _oXMLConfig.Nom_Fichier
            ' With Repertoire_Sortie "C:\Out" and Nom_Fichier "export.txt", rows go to
            ' "C:\Out\~$export.txt", which is later renamed to "C:\Out\export.txt" in the same
            ' directory.
            _FilePathFinal = Path.Combine(_oXMLConfig.Repertoire_Sortie, _FileNameFinal)
            _FilePathTemp = Path.Combine(_oXMLConfig.Repertoire_Sortie, "~$" & _FileNameFinal)

            _Date_limite = Today.AddMonths(-1)
            ' Emptying the buffer here means each .dbg file holds this run only.
            _strDebug.GetStringBuilder().Clear()
        Catch ex As Exception
            _Statut = eStatutActivationPlugin.Erreur
            _Message = "[Initialisation] " & ex.Message
        End Try
        Try
            'Filter & Trier
            For Each otache In ListeTaches.FindAll(AddressOf f_Filtrer_Tache).OrderBy(Function(x) x.Identifiant_ERP)
                ' For each task, the OF end date is looked up in the whole unfiltered list: every
                ' task with the same valid OF code, sorted by start date, the last one's
                ' Date_Fin_Tache. A task without a valid OF keeps Date.MinValue.
                _strDebug.WriteLine("Traitement ligne : " & otache.Identifiant & " - " & otache.Identifiant_ERP)

                'Arrêter le traitement ?
                If _blnArret_Demande Then Exit For

                '---CONTROLE dates
                DateFinOF = Date.MinValue

                'Récupérer les dates du premier et dernier tronçon pour ce même n° d'OF
                If otache.Entite(eNiveauEntite.ORDRE_FABRICATION) IsNot Nothing AndAlso
                        otache.Entite(eNiveauEntite.ORDRE_FABRICATION).EstValide Then
                    'Récupérer la dernière tâche de cet OF
                    derniereTacheOF = ListeTaches.FindAll(Function(x) x.Entite(eNiveauEntite.ORDRE_FABRICATION) IsNot Nothing AndAlso
                                                            x.Entite(eNiveauEntite.ORDRE_FABRICATION).EstValide AndAlso
                                                            x.Entite(eNiveauEntite.ORDRE_FABRICATION).Code = otache.Entite(eNiveauEntite.ORDRE_FABRICATION).Code).
                        OrderBy(Function(x) x.Date_Debut_Tache).LastOrDefault
                    'Récupérer la date de fin
                    If derniereTacheOF IsNot Nothing Then DateFinOF = derniereTacheOF.Date_Fin_Tache
                End If

                '---TRAITEMENT
                f_Traiter_Tache(otache, DateFinOF)
                'fin For
            Next
        Catch ex As Exception
            ' otache is the task that failed; closing the writer releases the temporary file, and
            ' Exit Sub skips the rename and the .dbg file.
            _Statut = eStatutActivationPlugin.Erreur
            _Message = "[Traitement - Tache #" & otache.Identifiant & "] " & ex.Message
            If _blnFichier_Ouvert Then _sw.Close()
            Exit Sub
        End Try

        ' False when no task produced a row, for example when every ERP identifier was rejected,
        ' so no file exists to close.
        If _blnFichier_Ouvert Then
            _sw.Close()

            If _blnArret_Demande Then
                ' After a stop, the partial temporary file is deleted and no final file is
                ' created, but the .dbg log below is still written.
                File.Delete(_FilePathTemp)
                _Message = "Le traitement a été interrompu. Le fichier d'export n'a pas été créé."
            Else
                ' A failed rename returns with status Erreur, and no .dbg file is written.
                If Not f_Creer_Fichier_Final() Then Exit Sub
            End If
            '---Créer le fichier DEBUG
            If File.Exists(_FilePathFinal & ".dbg") Then File.Delete(_FilePathFinal & ".dbg")
            ' For "C:\Out\export.txt" the log is "C:\Out\export.txt.dbg", overwritten on each run.
            File.WriteAllText(_FilePathFinal & ".dbg", _strDebug.ToString())
        Else
            _Message = "Aucune tâche ne correspond aux critères de sélection. Le fichier d'export n'a pas été créé."
        End If

        _Statut = eStatutActivationPlugin.EnService
    End Sub

    Private Sub f_Traiter_Tache(p_tache As Tache, p_datefinOF As Date)
        ' The ERP identifier must split on "-" into exactly two parts: "12345-10#2" gives "12345"
        ' and "10#2", and the second part is cut at "#" to "10". "12345" or "1-2-3" is logged as
        ' rejected and writes nothing.
        Dim arr_ID_ERP() As String = p_tache.Identifiant_ERP.ToString().Split("-"c)

        'Ajouter la tâche courante
        _strDebug.WriteLine("Traitement ID_ERP : " & p_tache.Identifiant_ERP.ToString())
        If arr_ID_ERP.Length <> 2 Then
            _strDebug.WriteLine("----> ID_ERP : " & p_tache.Identifiant_ERP.ToString() & " Rejeté")
            Exit Sub
        End If

        'Ouvrir un nouveau fichier si nécessaire (2 entités / plage de date de la tâche)
        If Not _blnFichier_Ouvert Then f_Ouvrir_Nouveau_Fichier()

        ' Columns are: ERP part one, ERP part two, task identifier, task start, OF end, zone 7
        ' prefix, zone 2, task end.
        _sw.AddValue(arr_ID_ERP(0))
        If arr_ID_ERP(1).Contains("#") Then
            _sw.AddValue(arr_ID_ERP(1).Substring(0, arr_ID_ERP(1).IndexOf("#")))
        Else
            _sw.AddValue(arr_ID_ERP(1))
        End If
        _sw.AddValue(p_tache.Identifiant)
        _sw.AddValue(p_tache.Date_Debut_Tache.ToString(FORMAT_DATE_LIGNE))
        ' Date.MinValue, used when there is no OF, comes out as "01/01/0001".
        _sw.AddValue(p_datefinOF.ToString(FORMAT_DATE_LIGNE_OF))
        ' "ABCDEFG" gives "ABCDE"; any value shorter than five characters, such as "AB", gives
        ' "0".
        If p_tache.Zone_Configurable_7.ToString().Length >= 5 Then
            _sw.AddValue(p_tache.Zone_Configurable_7.ToString().Substring(0, 5))
        Else
            _sw.AddValue("0")
        End If
        _sw.AddValue(p_tache.Zone_Configurable_2)
        _sw.AddValue(p_tache.Date_Fin_Tache.ToString(FORMAT_DATE_LIGNE_OF))
        _sw.NewLine()
    End Sub

    Private Sub f_Ouvrir_Nouveau_Fichier()
        ' The temporary path is the only target, separated by ";" and encoded as UTF-8 without a
        ' byte-order mark.
        _sw = New CalreVo.Kernel.claCsvStreamWriter(_FilePathTemp, ";", New UTF8Encoding(False), False)
        _sw.ReplaceSeparatorInValues = True
        _blnFichier_Ouvert = True
    End Sub

    Private Function f_Creer_Fichier_Final() As Boolean
        'Changer le nom du fichier
        Dim iCountCompteurDelaiRenameFile As Integer = 0
        ' Up to 10 delete attempts, each failure followed by a one-second pause, so a locked final
        ' file can hold the run for about ten seconds.
        While File.Exists(_FilePathFinal) And iCountCompteurDelaiRenameFile < 10
            iCountCompteurDelaiRenameFile += 1
            Try
                File.Delete(_FilePathFinal)
            Catch
                'Délai de 1000 ms
                Threading.Thread.Sleep(1000)
            End Try
        End While
        If File.Exists(_FilePathFinal) Then
            _Statut = eStatutActivationPlugin.Erreur
            _Message = "[Traitement - RenameFile] Le fichier est en cours d'utilisation"
            Return False
        End If
        Try
            ' RenameFile takes a bare file name and keeps the temporary file's directory.
            My.Computer.FileSystem.RenameFile(_FilePathTemp, _FileNameFinal)
            _Message = "Le fichier d'export a été créé."
        Catch ex As Exception
            _Statut = eStatutActivationPlugin.Erreur
            _Message = "[Traitement - RenameFile] " & ex.Message
            Return False
        End Try

        Return True
    End Function

    Private Function f_Charger_Configuration(p_Config As String) As Boolean

        Dim oXmlStream As New claXmlStream
        ' A fresh object is used so no values from an earlier configuration remain when the new
        ' one is empty or fails to load.
        _oXMLConfig = New claXMLConfigPlugin_Galrotor01

        ' An empty configuration is accepted with the empty defaults, which then fail the
        ' directory check in f_Controler_Configuration.
        If String.IsNullOrWhiteSpace(p_Config) Then
            Return True
        Else
            Try
                oXmlStream.Deserialiser(p_Config, _oXMLConfig)
            Catch ex As Exception
                _Message = "Erreur chargement configuration : " & ex.Message

                Return False
            End Try
            Return True
        End If
    End Function

    Private Function f_Controler_Configuration() As Boolean
        _Message = ""
        ' The directory check runs first, and each failing check leaves its own reason in
        ' _Message.
        If Not Controler_Repertoire(_oXMLConfig.Repertoire_Sortie) Then Return False
        If Not f_Controler_Fichier() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Public so a caller can check a directory on its own; it clears _Message before checking.
    ''' </summary>
    Public Function Controler_Repertoire(p_Repertoire_Sortie As String) As Boolean
        _Message = ""
        If String.IsNullOrWhiteSpace(p_Repertoire_Sortie) Then
            _Message = "Le répertoire n'est pas renseigné.  Veuillez choisir un chemin valide."
            Return False
        End If
        If My.Computer.FileSystem.DirectoryExists(p_Repertoire_Sortie) = False Then
            _Message = "Ce répertoire n'existe pas.  Veuillez choisir un chemin valide."
            Return False
        End If
        Dim strFichierTest As String = "temp.txt"

        ' The write test uses a "temp.txt" path inside the directory, through
        ' CalreVo.Kernel.FileTools.CanWrite.
        If CalreVo.Kernel.FileTools.CanWrite(Path.Combine(p_Repertoire_Sortie, strFichierTest)) = False Then
            _Message = "Les droits d'écriture ne sont pas suffisants dans ce répertoire.  Veuillez choisir un chemin valide."
            Return False
        End If
        Return True
    End Function

    Private Function f_Controler_Fichier() As Boolean

        If String.IsNullOrWhiteSpace(_oXMLConfig.Nom_Fichier) Then
            _Message = "Veuillez renseigner le nom du fichier"
            Return False
        End If

        '---Contrôler le nom de fichier
        For Each charactereInterdit As Char In Path.GetInvalidFileNameChars
            ' Any character from Path.GetInvalidFileNameChars, including directory separators,
            ' rejects the name.
            If _oXMLConfig.Nom_Fichier.Contains(CStr(charactereInterdit)) Then
                _Message = "Le nom du fichier contient des caractères non autorisés"
                Return False
            End If
        Next

        ' "export" becomes "export.txt", while "export.csv" or "a.b" is kept as is; the change is
        ' stored in the configuration used by later runs.
        If _oXMLConfig.Nom_Fichier.Contains(".") = False Then
            _oXMLConfig.Nom_Fichier += ".txt"
        End If

        Return True
    End Function
#End Region
End Class
