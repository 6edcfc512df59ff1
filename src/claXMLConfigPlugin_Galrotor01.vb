''' <summary>
''' Répertoire et fichier exportation Galrotor
''' </summary>
Public Class claXMLConfigPlugin_Galrotor01

#Region "CONFIG - Fichier"
    ''' <summary>
    ''' Répertoire de construction de sortie
    ''' </summary>
    Public Property Repertoire_Sortie As String = String.Empty

    ''' <summary>
    ''' Nom du fichier de sortie
    ''' </summary>
    Public Property Nom_Fichier As String = String.Empty
#End Region
End Class
