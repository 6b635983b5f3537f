' Converts a DateTime into an encrypted Base64 token and back again. The two writers serialize the
' date with either the binary formatter or the XML serializer. Both encrypt with a key hashed from
' keyText. FromToken decrypts with that same key and tries XML first. If that fails, it falls back
' to binary, first with Simple assembly matching and then with Full.
Namespace Ralnorix.MachineLicense40
    Friend Class ProtectedDateCodec
        <Security.SecuritySafeCritical>
        Friend Shared Function ToBinaryToken(value As DateTime, keyText As String) As String
            Dim encrypted As Byte()
            Dim formatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim stream = New IO.MemoryStream()
            Dim permissions = New Security.PermissionSet(Security.Permissions.PermissionState.None)
            Dim permission = permissions.AddPermission(New Security.Permissions.SecurityPermission(Security.Permissions.SecurityPermissionFlag.SerializationFormatter))
            ' Give myself a pass to the serializer.
            permissions.Assert()
            ' Need the following line in order to work with older object versions.
            formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            formatter.Serialize(stream, value)
            stream.Flush()
            ' The key is hashed from keyText on every call, so FromToken has to be given the same
            ' text for decryption to reproduce these bytes.
            encrypted = LicenseCrypto.EncryptBytes(stream.ToArray(), LicenseCrypto.HashKeyBytes(keyText), Nothing)
            stream.Close()
            Return Convert.ToBase64String(encrypted)
        End Function

        <Security.SecuritySafeCritical>
        Friend Shared Function ToXmlToken(value As DateTime, keyText As String) As String
            Dim encrypted As Byte()
            Dim serializer = New Xml.Serialization.XmlSerializer(GetType(DateTime))
            Dim stream = New IO.MemoryStream()
            Dim permissions = New Security.PermissionSet(Security.Permissions.PermissionState.None)
            Dim permission = permissions.AddPermission(New Security.Permissions.SecurityPermission(Security.Permissions.SecurityPermissionFlag.SerializationFormatter))
            ' Give myself a pass to the serializer.
            permissions.Assert()
            ' Produces the XML form of the date, which FromToken tries before the binary form.
            serializer.Serialize(stream, value)
            stream.Flush()
            encrypted = LicenseCrypto.EncryptBytes(stream.ToArray(), LicenseCrypto.HashKeyBytes(keyText), Nothing)
            stream.Close()
            Return Convert.ToBase64String(encrypted)
        End Function

        Friend Shared Function FromToken(token As String, keyText As String) As DateTime
            ' A token that is not valid Base64 throws here, before any decryption or
            ' deserialization is attempted.
            Dim decrypted As Byte() = LicenseCrypto.DecryptBytes(Convert.FromBase64String(token), LicenseCrypto.HashKeyBytes(keyText), Nothing)
            Dim formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(DateTime))
            Dim stream = New IO.MemoryStream(decrypted)
            Try
                ' The formatter is created only in the catch below, so the binary path runs only
                ' after the XML read has failed.
                Dim result = CDate(serializer.Deserialize(stream))
                stream.Close()
                Return result
            Catch ex As Exception
                ' Fallback to binary serialization
                formatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                formatter.Binder = New DateTimeOnlyBinder()
            End Try
            Try
                formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
                ' The failed attempt has already advanced the stream, so it is rewound before the
                ' binary read starts over from the first byte.
                stream.Seek(0, IO.SeekOrigin.Begin)
                Dim result = CDate(formatter.Deserialize(stream))
                stream.Close()
                Return result
            Catch ex As Exception
                ' Second binary attempt with Full assembly matching; if this one also throws, the
                ' exception reaches the caller.
                formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Full
                stream.Seek(0, IO.SeekOrigin.Begin)
                Dim result = CDate(formatter.Deserialize(stream))
                stream.Close()
                Return result
            End Try
        End Function

        ''' <summary>
        ''' Limits binary deserialization in FromToken to the single type a date token should
        ''' contain.
        ''' </summary>
        Private NotInheritable Class DateTimeOnlyBinder
            Inherits Runtime.Serialization.SerializationBinder

            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                ' The check is ordinal and case-sensitive. A type name other than System.DateTime,
                ' or a null or non-mscorlib assembly name, makes both binary attempts throw.
                If typeName = "System.DateTime" AndAlso assemblyName IsNot Nothing AndAlso assemblyName.StartsWith("mscorlib", StringComparison.Ordinal) Then
                    Return GetType(DateTime)
                End If
                Throw New Runtime.Serialization.SerializationException("Unexpected type in date token.")
            End Function
        End Class
    End Class
End Namespace
