' Converts objects to and from XML with XmlSerializer, keyed on the object's runtime type:
' serializeObject writes a file, deSerializeObject reads one back, and toXMLString returns the
' text.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Xml.Serialization

Public Class Serializer

    Public Sub serializeObject(ByVal sFileName As String, _
                               ByVal o As Object)
        Using writer As StreamWriter = New StreamWriter(sFileName)
            Dim s As XmlSerializer = New XmlSerializer(o.GetType)
            s.Serialize(writer, o)
        End Using
    End Sub

    Public Sub deSerializeObject(ByVal sFileName As String, _
                             ByRef o As Object)
        ' The serializer is built from the type of the o passed in, so o must already hold an
        ' instance of the target type; it is then replaced by the newly read object.
        Dim s As XmlSerializer = New XmlSerializer(o.GetType)
        Using reader As StreamReader = _
        New StreamReader(sFileName)
            o = s.Deserialize(reader)
        End Using
    End Sub

    Public Function toXMLString(ByVal o As Object) As String
        Dim writer As StringWriter = New StringWriter()
        Dim s As XmlSerializer = New XmlSerializer(o.GetType)
        s.Serialize(writer, o)
        Dim str As String = writer.ToString
        writer.Close()
        Return str
    End Function
End Class
