' STAND-IN for the host program's plug-in contract (namespace Interfaces). The host is not
' rebuilt: only the members that the plug-in, its form and the example call are here.

Namespace Interfaces

    Public Enum eTypePlugin As SByte
        Export_Tache
    End Enum

    Public Enum eDeclencheurPlugin As SByte
        PMO_Temps_Tache
    End Enum

    Public Enum eStatutActivationPlugin
        Inutilise
        EnService
        Erreur
    End Enum

    Public Enum eNiveauEntite
        ORDRE_FABRICATION
    End Enum

    ''' <summary>What the host calls on a plug-in.</summary>
    Public Interface IDirectPlanningPlugin
        ReadOnly Property Description As String
        ReadOnly Property GUID As String
        ReadOnly Property Libelle As String
        ReadOnly Property TypePlugin As SByte
        ReadOnly Property Declencheur As SByte
        ReadOnly Property Message As String
        ReadOnly Property Version As String
        ReadOnly Property Delai_Execution_Maximum As Integer
        Function Creer_Formulaire_ConfigForm(ByRef Formulaire_Parent As System.Windows.Forms.Form) As IDirectPlanningPluginForm
        Sub Initialiser(p_config As String)
        Sub Demarrer_Traitement(ListeTaches As List(Of Tache))
        Sub Arreter_Traitement(Immediat As Boolean)
        Event PresenceElements As EventHandler
    End Interface

    ''' <summary>A plug-in's configuration form: the host sets Configuration before showing it and reads it back after OK.</summary>
    Public Interface IDirectPlanningPluginForm
        Property Configuration As String
    End Interface

    ''' <summary>An entity (such as a manufacturing order) that a task belongs to.</summary>
    Public Class TacheEntite
        Public Property Code As String = String.Empty
        Public Property EstValide As Boolean
    End Class

    ''' <summary>A task of the plan, as the host hands it to the plug-in.</summary>
    Public Class Tache
        Private ReadOnly _Entites As New Dictionary(Of eNiveauEntite, TacheEntite)

        Public Property Identifiant As Integer
        Public Property Identifiant_ERP As String = String.Empty
        Public Property Tache_Planifiee As Boolean
        Public Property Date_Debut_Tache As Date
        Public Property Date_Fin_Tache As Date
        Public Property Zone_Configurable_2 As String = String.Empty
        Public Property Zone_Configurable_7 As String = String.Empty

        ''' <summary>The task's entity at that level, Nothing where it has none.</summary>
        Public Property Entite(niveau As eNiveauEntite) As TacheEntite
            Get
                Dim oEntite As TacheEntite = Nothing
                _Entites.TryGetValue(niveau, oEntite)
                Return oEntite
            End Get
            Set(value As TacheEntite)
                _Entites(niveau) = value
            End Set
        End Property
    End Class

End Namespace
