Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml

Namespace Ralnorix.MachineLicense40
''' <summary>
''' Lets XmlSerializer handle any IDictionary by writing each pair with its key and value type names
''' so that ReadXml can rebuild them. The shared helpers wrap this for streams, strings and byte
''' arrays.
''' </summary>
Public Class DictionarySerializer
    Implements IXmlSerializable

    ''' <summary>
    ''' WriteXml reads this dictionary and ReadXml fills it; Deserialize returns this same object.
    ''' </summary>
    Private DictionaryToSerialize As IDictionary

    ''' <summary>
    ''' XmlSerializer builds instances through this constructor, so every deserialized dictionary
    ''' comes back as a Hashtable, whatever type was serialized.
    ''' </summary>
    Public Sub New()
        ' Default constructor provides a dictionary that is externally populated by method call.
        ' Includes the (useless) parameterless constructor required for Deserialization
        DictionaryToSerialize = New Hashtable
    End Sub

    Public Sub New(ByVal sourcedictionary As IDictionary)
        ' Constructor with the dictionary filled at construction
        ' currently provides no method to extract the dictionary

        DictionaryToSerialize = sourcedictionary
    End Sub

    ''' <summary>
    ''' StreamWriter encodes as UTF-8. The writer is flushed but not closed, which keeps the stream
    ''' open, and the stream is rewound so readers start at the beginning.
    ''' </summary>
    Private Shared Function StringToStream(ByVal s As String) As MemoryStream
        Dim ms As New MemoryStream
        Dim sw As New StreamWriter(ms)
        With sw
            .Write(s)
            .Flush()
        End With
        ms.Seek(0, SeekOrigin.Begin)
        Return ms
    End Function

    ''' <summary>
    ''' Rewinds first, so the whole stream is read regardless of its current position.
    ''' </summary>
    Private Shared Function StreamToString(ByVal s As Stream) As String

        s.Seek(0, SeekOrigin.Begin)
        Dim sr As New StreamReader(s)
        Return sr.ReadToEnd
    End Function

    ''' <summary>
    ''' Nothing yields Nothing; the serializer is built from the object's runtime type, not a
    ''' declared type.
    ''' </summary>
    Public Shared Function XmlSerialize(ByVal obj As Object) As String
        'Shared function that serializes obj
        Dim Result As String
        If obj Is Nothing Then Return Nothing
        Dim ms As New MemoryStream
        Dim xs As New XmlSerializer(obj.GetType)
        xs.Serialize(ms, obj)
        Result = StreamToString(ms)
        ms.Close()
        Return Result
    End Function

   Public Shared Function XmlDeserialize(ByVal source As String, ByVal typename As String) As Object
        'Shared function that reconstructs an object from a serialized instance

        Dim ms As MemoryStream = StringToStream(source)
        Dim o As Object
        With ms
            ' The type name is resolved case-insensitively without throwing; an unresolved name
            ' yields Nothing, and the XmlSerializer constructor then throws.
            Dim xs As New XmlSerializer(Type.GetType(typename, False, True))

            o = xs.Deserialize(ms)
            ms.Close()
        End With
        Return o
    End Function

    ''' <summary>
    ''' Wrapping the dictionary makes XmlSerializer call WriteXml; output is written at the stream's
    ''' current position, and the stream is neither rewound nor closed.
    ''' </summary>
    Public Shared Sub Serialize(ByVal strm As Stream, ByVal dictionary As IDictionary)
        Dim ds As New DictionarySerializer(dictionary)
        Dim xs As New XmlSerializer(GetType(DictionarySerializer))
        xs.Serialize(strm, ds)
    End Sub

    ''' <summary>
    ''' Reads from the stream's current position and returns the dictionary that ReadXml filled.
    ''' </summary>
    Public Shared Function Deserialize(ByVal strm As Stream) As IDictionary
        Dim xs As New XmlSerializer(GetType(DictionarySerializer))
        Dim ds As DictionarySerializer = DirectCast(xs.Deserialize(strm), DictionarySerializer)
        Return ds.DictionaryToSerialize
    End Function

    Public Shared Function Serialize(ByVal dictionary As IDictionary) As String
        Dim Result As String

        ' An empty dictionary still produces a document containing an empty dictionary element;
        ' only Nothing returns Nothing.
        If dictionary Is Nothing Then Return Nothing
        Dim ms As New MemoryStream

        Serialize(ms, dictionary)
        Result = StreamToString(ms)
        ms.Close()
        Return Result
    End Function

    Public Shared Function Deserialize(ByVal s As String) As IDictionary
        Dim ms As MemoryStream = StringToStream(s)
        Deserialize = Deserialize(ms)
        ms.Close()
        Return Deserialize
    End Function

    ''' <summary>
    ''' Copies the whole serialized stream into an array sized to its length, so the upper bound is
    ''' Length - 1.
    ''' </summary>
    Public Shared Function BSerialize(ByVal dictionary As IDictionary) As Byte()
        Dim buffer() As Byte
        If dictionary Is Nothing Then Return Nothing
        Dim ms As New MemoryStream
        Serialize(ms, dictionary)
        ReDim buffer(ms.Length - 1)
        ms.Seek(0, SeekOrigin.Begin)
        ms.Read(buffer, 0, buffer.Length)
        Return buffer
    End Function

    Public Shared Function BDeserialize(ByVal b As Byte()) As IDictionary
        If b Is Nothing Then Return Nothing
        Dim ms As New MemoryStream(b)
        BDeserialize = Deserialize(ms)
        ms.Close()
    End Function

#Region "IXMLSerialize"


    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        ' Default scheme not used - this is handled via dynamic methods
        Return Nothing
    End Function

    ''' <summary>
    ''' On entry the reader sits on the wrapper element that XmlSerializer passes in; Read steps
    ''' inside, and ReadStartElement skips whitespace to reach the dictionary element.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim k As Object
        Dim v As Object
        Dim Serializer As XmlSerializer
        Dim ktypename As String

        reader.Read()
        reader.ReadStartElement("dictionary")
        While reader.NodeType <> Xml.XmlNodeType.EndElement
            reader.ReadStartElement("item")
            ktypename = reader.ReadElementString("keyType")
            Dim vtypename As String = reader.ReadElementString("valueType")
            ' String keys are read as plain element text; other keys are deserialized by their
            ' type's serializer from the element at the current position.
            If ktypename = GetType(String).FullName Then
                k = reader.ReadElementString("key")
            Else
                Serializer = New XmlSerializer(Type.GetType(ktypename, False, True))
                k = Serializer.Deserialize(reader)
            End If
            ' An empty type name marks a null value, for which WriteXml wrote no value element.
            If vtypename = "" Then
                v = Nothing
            ElseIf vtypename = GetType(String).FullName Then
                v = reader.ReadElementString("value")
            Else
                Serializer = New XmlSerializer(Type.GetType(vtypename, False, True))
                v = Serializer.Deserialize(reader)
            End If
            reader.ReadEndElement()
            ' Skips whitespace so the loop test sees either the next item or the end of the
            ' dictionary.
            reader.MoveToContent()
            ' Add throws if the XML repeats a key.
            DictionaryToSerialize.Add(k, v)
        End While
        reader.ReadEndElement()
    End Sub

    ''' <summary>
    ''' Each item is written as keyType, valueType, key, value, which is exactly the order ReadXml
    ''' reads, so both methods must change together.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        Dim key As Object
        Dim value As Object
        Dim sox As XmlSerializer
        Dim soy As XmlSerializer

        writer.WriteStartElement("dictionary")
        For Each key In DictionaryToSerialize.Keys
            value = DictionaryToSerialize.Item(key)
            writer.WriteStartElement("item")
            ' Types other than String are named with their assembly, so that ReadXml finds them
            ' wherever they live; a null value is written with an empty type and no value.
            writer.WriteElementString("keyType", If(TypeOf key Is String, key.GetType.FullName, key.GetType.AssemblyQualifiedName))
            writer.WriteElementString("valueType", If(value Is Nothing, "", If(TypeOf value Is String, value.GetType.FullName, value.GetType.AssemblyQualifiedName)))
            If TypeOf key Is String Then
                writer.WriteElementString("key", key.ToString)
            Else
                ' A non-string key's element is named by its type's serializer root (for example
                ' int) rather than key; ReadXml does not check that name.
                sox = New XmlSerializer(key.GetType)
                sox.Serialize(writer, key)
            End If

            If TypeOf value Is String Then
                writer.WriteElementString("value", value.ToString)
            ElseIf value IsNot Nothing Then
                soy = New XmlSerializer(value.GetType)
                soy.Serialize(writer, value)
            End If
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
    End Sub

#End Region

End Class
End Namespace
