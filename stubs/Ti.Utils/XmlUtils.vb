' Stand-in for the Ti.Utils library: XmlUtils over the framework's XmlSerializer.
Imports System.Xml.Serialization

Public NotInheritable Class XmlUtils
    ''' <summary>The object an XML text describes, or Nothing when the text does not describe one.</summary>
    Public Shared Function Deserialize(Of T)(ByVal lsXml As String) As T
        Try
            Using loReader As New IO.StringReader(lsXml)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(loReader), T)
            End Using
        Catch ex As InvalidOperationException
            Return Nothing
        End Try
    End Function
End Class
