' REPLACEMENT for the maker's library CalreVo.Kernel, which cannot be had: only the members that
' the plug-in and its form call, each doing the real work.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Namespace CalreVo.Kernel

    ''' <summary>Writes a separated-values file, value by value and line by line.</summary>
    Public Class claCsvStreamWriter
        Private ReadOnly _Writer As StreamWriter
        Private ReadOnly _Separateur As String
        Private _DebutLigne As Boolean = True

        ''' <summary>When True, a separator inside a value becomes a space.</summary>
        Public Property ReplaceSeparatorInValues As Boolean

        Public Sub New(p_Chemin As String, p_Separateur As String, p_Encodage As Encoding, p_Ajouter As Boolean)
            _Writer = New StreamWriter(p_Chemin, p_Ajouter, p_Encodage)
            _Separateur = p_Separateur
        End Sub

        Public Sub AddValue(p_Valeur As String)
            If p_Valeur Is Nothing Then p_Valeur = String.Empty
            If ReplaceSeparatorInValues Then p_Valeur = p_Valeur.Replace(_Separateur, " ")
            If Not _DebutLigne Then _Writer.Write(_Separateur)
            _Writer.Write(p_Valeur)
            _DebutLigne = False
        End Sub

        Public Sub NewLine()
            _Writer.WriteLine()
            _DebutLigne = True
        End Sub

        Public Sub Close()
            _Writer.Close()
        End Sub
    End Class

    ''' <summary>Turns objects into XML text and back, with XmlSerializer.</summary>
    Public Class claXmlStream
        Public Sub Deserialiser(Of T)(p_Xml As String, ByRef p_Objet As T)
            Using oReader As New StringReader(p_Xml)
                p_Objet = CType(New XmlSerializer(GetType(T)).Deserialize(oReader), T)
            End Using
        End Sub

        Public Function Serialiser(p_Objet As Object) As String
            Using oWriter As New StringWriter
                Call New XmlSerializer(p_Objet.GetType()).Serialize(oWriter, p_Objet)
                Return oWriter.ToString()
            End Using
        End Function
    End Class

    Public NotInheritable Class FileTools
        ''' <summary>True when that file can be opened for writing; a file made by the probe is removed.</summary>
        Public Shared Function CanWrite(p_Chemin As String) As Boolean
            Dim blnExistait As Boolean = File.Exists(p_Chemin)
            Try
                Using New FileStream(p_Chemin, FileMode.OpenOrCreate, FileAccess.Write)
                End Using
                If Not blnExistait Then File.Delete(p_Chemin)
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

End Namespace
