Namespace Ralnorix.MachineLicense40
Partial Friend Class RsaLicenseCrypto

#Region "Privates"

   '''<summary>The size of the key in bits.</summary>
   Private Const KeySize As Integer = 1024

   Private Shared m_rsa As System.Security.Cryptography.RSACryptoServiceProvider

   'RSACryptoServiceProvider is not protected from multithreaded access
   Private Shared m_syncLock As New System.Text.StringBuilder()

   Private Shared m_impersonationLevel As System.Security.Principal.TokenImpersonationLevel

   'Controls whether some exception information is recorded in the log. 
   Private Shared m_logExceptionsSwitch As System.Diagnostics.BooleanSwitch = Nothing


#End Region 'Privates

#Region "Shared Members"

   ''' <summary>
   ''' Diagnostic trace source. This uses the Framework standard
   ''' TraceSource for more flexible configuration.
   ''' </summary>
   Friend Shared Log As New System.Diagnostics.TraceSource(StringTable.ajz(15953), System.Diagnostics.SourceLevels.Off)

#End Region ' Shared Members

#Region "Shared Methods"


   ''' <summary>
   ''' Sets up the RSA key.
   ''' </summary>
   <System.Security.SecuritySafeCritical> _
   Private Shared Sub AcquireKey()

      SyncLock (m_syncLock)
         Dim keyPermission As System.Security.Permissions.KeyContainerPermission = Nothing

         Try
            keyPermission = New System.Security.Permissions.KeyContainerPermission(System.Security.Permissions.PermissionState.Unrestricted)
            keyPermission.Assert()
         Catch ex As Exception
         End Try

         InitializeCryptoConfig()

         If m_rsa Is Nothing Then

            'Create the RSACryptoServiceprovider, first with the user key store, then with the machine key store
            Try
               m_rsa = New System.Security.Cryptography.RSACryptoServiceProvider(KeySize, GetCspParameters(False))
               m_rsa.PersistKeyInCsp = False
               Dim keyXml As String = m_rsa.ToXmlString(True)

            Catch e As Exception

               If m_rsa IsNot Nothing Then
                  m_rsa.Clear()
               End If
               m_rsa = Nothing

               LogDiagnostic(StringTable.ajz(15943), e, TraceLevel.Warning)

               Try
                  m_rsa = New System.Security.Cryptography.RSACryptoServiceProvider(KeySize, GetCspParameters(True))
                  m_rsa.PersistKeyInCsp = False
                  Dim keyXml As String = m_rsa.ToXmlString(True)

               Catch e2 As Exception
                  If m_rsa IsNot Nothing Then
                     m_rsa.Clear()
                  End If
                  m_rsa = Nothing

                  LogDiagnostic(StringTable.ajz(15948), e2, TraceLevel.[Error])

                  Throw e2
               End Try
            End Try
         End If

         m_impersonationLevel = System.Security.Principal.WindowsIdentity.GetCurrent().ImpersonationLevel
      End SyncLock

   End Sub

   ''' <summary>
   ''' Releases the RSA key container
   ''' </summary>
   Private Shared Sub ReleaseKey()
      If m_impersonationLevel <> System.Security.Principal.TokenImpersonationLevel.None Then
         If m_rsa IsNot Nothing Then
            Try
               m_rsa.Clear()
            Catch ex As Exception
            End Try
            m_rsa = Nothing
            m_impersonationLevel = System.Security.Principal.TokenImpersonationLevel.None
         End If
      End If
   End Sub


   ''' <summary>Builds the parameters for the key container.</summary>
   ''' <param name="useMachineContainer">Use the machine or the user container</param>
   Private Shared Function GetCspParameters(ByVal useMachineContainer As Boolean) As System.Security.Cryptography.CspParameters
      Dim param As New System.Security.Cryptography.CspParameters()

      param.Flags = System.Security.Cryptography.CspProviderFlags.UseArchivableKey

      If useMachineContainer Then
         param.Flags = System.Security.Cryptography.CspProviderFlags.UseMachineKeyStore
      Else
         param.Flags = System.Security.Cryptography.CspProviderFlags.NoPrompt
      End If

      Return param
   End Function

#End Region ' Shared Methods
#Region "Methods"

   Public Shared Sub ResetCrypto()
      Try
         SyncLock (m_syncLock)
            If (m_rsa IsNot Nothing) Then
               m_rsa.Clear()
               m_rsa = Nothing
               m_impersonationLevel = System.Security.Principal.TokenImpersonationLevel.None
            End If

         End SyncLock


      Catch ex As Exception

      End Try
   End Sub

   ''' <summary>
   ''' Encryption using the machine's keys
   ''' </summary>
   ''' <param name="registeredDomain">The key of the protected item</param> 
   ''' <param name="xdoc">The document to encrypt.</param>
   ''' <param name="encryptedSecret">The encrypted secret returned to the caller.</param>
   ''' <param name="secret">The secret key used to encrypt the document.</param>
   ''' <returns>The encrypted document.</returns>
   Public Shared Function EncryptDocument(ByVal registeredDomain As String, ByVal xdoc As System.Xml.XmlDocument, ByRef encryptedSecret As Byte(), ByRef secret As Byte()) As Byte()

      Dim encrypted As Byte() = LicenseCrypto.EncryptXml(xdoc, secret)

      'Sync the keyContainer access so we can keep it cleared at other times.
      Try
         'lock the object and specify a key value.
         SyncLock (m_syncLock)
            AcquireKey()
            LoadKey(registeredDomain)

            'Encrypt the secret with RSA 
            encryptedSecret = m_rsa.Encrypt(secret, False) 'Don't use fOAEP

            ReleaseKey()

         End SyncLock

      Catch ex As Exception
         encryptedSecret = Nothing
         LogDiagnostic(StringTable.ajz(15834), ex, TraceLevel.[Error])

      End Try

      Return encrypted
   End Function

   ''' <summary>
   ''' Encrypt a document using the machine key and build the license document.
   ''' </summary>
   ''' <param name="registeredDomain">Key of the document</param>
   ''' <param name="xdoc">XmlDocument to encrypt</param>
   ''' <param name="strActivation">Existing activation string, possibly blank</param>
   ''' <param name="properties">Properties to encrypt into the document. Null to omit.</param>
   ''' <param name="encryptedSecret">Secret as encrypted</param>
   ''' <param name="secret">The secret key used for the encryption.</param>
   ''' <returns>The new license document.</returns>
   Public Shared Function BuildLicenseDocument(ByVal registeredDomain As String, ByVal xdoc As System.Xml.XmlDocument, ByVal strActivation As String, ByVal properties As System.Collections.IDictionary, ByRef encryptedSecret As Byte(), ByRef secret As Byte()) As System.Xml.Linq.XDocument
      Dim ns As System.Xml.Linq.XNamespace = System.Xml.Linq.XNamespace.Get("")

      Dim rootName As System.Xml.Linq.XName = ns.GetName(StringTable.ajz(15992))
      Dim attributeName As System.Xml.Linq.XName = ns.GetName(StringTable.ajz(15970))
      Dim documentName As System.Xml.Linq.XName = ns.GetName(StringTable.ajz(15978))
      Dim activationName As System.Xml.Linq.XName = ns.GetName(StringTable.ajz(15981))
      Dim passwordName As System.Xml.Linq.XName = ns.GetName(StringTable.ajz(15770))
      Dim propertiesName As System.Xml.Linq.XName = ns.GetName(StringTable.ajz(15749))

      Dim strDocument As String = Nothing
      Dim strProperties As String = Nothing

      'encode the items to protect and the properties.
      Try
         secret = Nothing

         If xdoc IsNot Nothing Then
            strDocument = Convert.ToBase64String(LicenseCrypto.EncryptXml(xdoc, secret))
         End If

         If secret Is Nothing Then
            secret = LicenseCrypto.GenerateKeyBytes()
         End If

         If properties IsNot Nothing Then
            strProperties = Convert.ToBase64String(LicenseCrypto.EncryptBytes(DictionarySerializer.BSerialize(properties), secret, Nothing))
         End If

      Catch e As Exception
         LogDiagnostic(StringTable.ajz(15795), e, TraceLevel.[Error])
      End Try

      Try
         'lock the object and specify a key value.
         SyncLock (m_syncLock)
            AcquireKey()
            LoadKey(registeredDomain)

            'Encrypt the secret with RSA 
            encryptedSecret = m_rsa.Encrypt(secret, False) 'Don't use fOAEP

            ReleaseKey()

         End SyncLock

      Catch ex As Exception
         LogDiagnostic(StringTable.ajz(15834), ex, TraceLevel.[Error])
      End Try

      Dim newList As New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration(StringTable.ajz(15840), StringTable.ajz(15844), Nothing), Nothing)

      newList.Add( _
    New System.Xml.Linq.XElement(rootName, New System.Xml.Linq.XAttribute(attributeName, StringTable.ajz(15854)), New System.Xml.Linq.XElement( _
    documentName, strDocument), New System.Xml.Linq.XElement( _
    activationName, strActivation), New System.Xml.Linq.XElement( _
    passwordName, Convert.ToBase64String(encryptedSecret)), New System.Xml.Linq.XElement( _
    propertiesName, strProperties)))


      Return newList

   End Function

   ''' <summary>
   ''' Checks that the key can be loaded.
   ''' </summary>
   ''' <param name="registeredDomain">The key of the protected item</param>
   ''' <returns>True if the key could be loaded (i.e. access to the lock was successsful)</returns>
   Friend Shared Function TryLoadKey(ByVal registeredDomain As String) As Boolean

      Try
         SyncLock (m_syncLock)
            AcquireKey()
            LoadKey(registeredDomain)
            ReleaseKey()
         End SyncLock
         Return True
      Catch ex As Exception
         Return False
      End Try

   End Function

   ''' <summary>
   ''' Reads the document, activation string and properties from a license document.
   ''' </summary>
   ''' <param name="licenseDoc">The license document</param>
   ''' <param name="secret">The secret key</param>
   ''' <param name="xdoc">The decrypted document</param>
   ''' <param name="properties">The decrypted properties</param>
   ''' <param name="strActivation">The activation string</param>
   Public Shared Sub ReadLicense(ByVal licenseDoc As System.Xml.Linq.XDocument, ByVal secret As Byte(), ByRef xdoc As System.Xml.XmlDocument, ByRef properties As System.Collections.IDictionary, ByRef strActivation As String)
      Try
         If licenseDoc.Root.Element(StringTable.ajz(15852)).Value <> "" Then
            xdoc = LicenseCrypto.DecryptXml(Convert.FromBase64String(licenseDoc.Root.Element(StringTable.ajz(15852)).Value), secret)
         End If
      Catch e As Exception
         LogDiagnostic(StringTable.ajz(15639), e, TraceLevel.[Error])
         Throw e
      End Try

      Try
         strActivation = licenseDoc.Root.Element(StringTable.ajz(15631)).Value
         If licenseDoc.Root.Element(StringTable.ajz(15668)).Value <> "" Then
            properties = DictionarySerializer.BDeserialize(LicenseCrypto.DecryptBytes(Convert.FromBase64String(licenseDoc.Root.Element(StringTable.ajz(15668)).Value), secret, Nothing))
         End If
      Catch e2 As Exception
         LogDiagnostic(StringTable.ajz(15650), e2, TraceLevel.[Error])
         Throw e2
      End Try
   End Sub

   ''' <summary>
   ''' Decrypts the secret with the machine key, then reads the license document.
   ''' </summary>
   Public Shared Sub ReadLicense(ByVal registeredDomain As String, ByVal licenseDoc As System.Xml.Linq.XDocument, ByRef secret As Byte(), ByRef xdoc As System.Xml.XmlDocument, ByRef properties As System.Collections.IDictionary, ByRef strActivation As String)
      Try
         Dim encryptedSecret As Byte() = Convert.FromBase64String(licenseDoc.Root.Element(StringTable.ajz(15707)).Value)
         secret = DecryptKey(registeredDomain, encryptedSecret)
         ReadLicense(licenseDoc, secret, xdoc, properties, strActivation)
      Catch ex As Exception
         LogDiagnostic(StringTable.ajz(15686), ex, TraceLevel.[Error])
      End Try
   End Sub

   ''' <summary>
   ''' Decrypts the secret with the given key, then reads the license document.
   ''' </summary>
   Public Shared Sub ReadLicense(ByVal rsa As System.Security.Cryptography.RSACryptoServiceProvider, ByVal licenseDoc As System.Xml.Linq.XDocument, ByRef secret As Byte(), ByRef xdoc As System.Xml.XmlDocument, ByRef properties As System.Collections.IDictionary, ByRef strActivation As String)
      Try
         Dim encryptedSecret As Byte() = Convert.FromBase64String(licenseDoc.Root.Element(StringTable.ajz(15722)).Value)
         secret = rsa.Decrypt(encryptedSecret, False)
         ReadLicense(licenseDoc, secret, xdoc, properties, strActivation)
      Catch ex As Exception
         LogDiagnostic(StringTable.ajz(15509), ex, TraceLevel.[Error])
      End Try
   End Sub

   ''' <summary>
   ''' Decrypts the secret with the machine key.
   ''' </summary>
   ''' <param name="registeredDomain">The key of the protected item</param>
   ''' <param name="encryptedSecret">The encrypted secret</param>
   ''' <returns>The decrypted secret, or the input if it could not be decrypted.</returns>
   Public Shared Function DecryptKey(ByVal registeredDomain As String, ByVal encryptedSecret As Byte()) As Byte()
      Dim secret As Byte()

      Try
         SyncLock (m_syncLock)
            AcquireKey()
            LogDiagnostic(StringTable.ajz(15545) & encryptedSecret.Length.ToString(), TraceLevel.Verbose)
            LoadKey(registeredDomain)
            LogDiagnostic(StringTable.ajz(15560), TraceLevel.Verbose)
            secret = m_rsa.Decrypt(encryptedSecret, False)
         End SyncLock
      Catch ex As Exception
         secret = encryptedSecret
         LogDiagnostic(StringTable.ajz(15590), ex, TraceLevel.Info)
      End Try

      Return secret
   End Function

   ''' <summary>
   ''' Verifies a signature of an identifier with the machine key.
   ''' </summary>
   ''' <param name="registeredDomain">The key of the protected item</param>
   ''' <param name="signature">The signature as Base64</param>
   ''' <param name="id">The signed identifier</param>
   ''' <returns>True if the signature is valid</returns>
   Public Shared Function VerifyData(ByVal registeredDomain As String, ByVal signature As String, ByVal id As Guid) As Boolean
      Dim verified As Boolean
      Dim signatureBytes As Byte()
      Dim result As Boolean

      Try
         SyncLock (m_syncLock)
            AcquireKey()
            LoadKey(registeredDomain)
            signatureBytes = Convert.FromBase64String(signature)
            verified = m_rsa.VerifyData(id.ToByteArray(), New System.Security.Cryptography.SHA1Managed(), signatureBytes)
            ReleaseKey()
            result = verified
         End SyncLock
      Catch ex As Exception
         result = False
      End Try

      Return result
   End Function


   ''' <summary>
   ''' Verifies the document contains a valid signature. Copies the signature's
   ''' content into a new SupportingData element.
   ''' </summary>
   ''' <param name="registeredDomain">Key of the data</param>
   ''' <param name="xdoc">The XmlDocument to verify</param>
   ''' <param name="NewElement">New element that receives the signature's content</param>
   ''' <returns>Returns the results of the verification (success or failure and why) </returns>
   <System.Security.SecuritySafeCritical> _
   Public Shared Function VerifyDocument(ByVal registeredDomain As String, ByVal xdoc As System.Xml.XmlDocument, ByRef NewElement As System.Xml.XmlElement) As VerifyDocResults
      Dim Signature As System.Xml.XmlElement
      Dim nodelist As System.Xml.XmlNodeList
      Dim x As Integer
      Dim Authentic As Boolean


      Try
         Signature = DirectCast(xdoc.GetElementsByTagName(StringTable.ajz(15447)).Item(0), System.Xml.XmlElement)

         If Signature Is Nothing Then
            Return VerifyDocResults.MissingSignature
         End If

         Dim SignedXml As New System.Security.Cryptography.Xml.SignedXml(xdoc)
         SignedXml.LoadXml(Signature)

         SyncLock (m_syncLock)
            AcquireKey()
            LoadKey(registeredDomain)

            Dim permissions As System.Security.PermissionSet = Nothing

            Try
               Try
                  permissions = New System.Security.PermissionSet(System.Security.Permissions.PermissionState.Unrestricted)
                  permissions.Assert()
               Catch e2 As Exception
               End Try

               'Now verify the signature
               Authentic = SignedXml.CheckSignature(m_rsa)
               ReleaseKey()

               If Authentic = False Then
                  Return VerifyDocResults.SignatureVerificationFailure
               End If

            Catch e3 As System.Security.Cryptography.CryptographicException
               'Some internal error in the Crypto provider
               Return VerifyDocResults.SignatureVerificationFailure

            Finally
               System.Security.CodeAccessPermission.RevertAssert()
            End Try

            'Create the SupportingData element
            NewElement = xdoc.CreateElement(StringTable.ajz(15453))

            ' retrieve the IDs into the SupportingData element
            nodelist = Signature.GetElementsByTagName(StringTable.ajz(15433)).Item(0).ChildNodes
            For x = 0 To nodelist.Count - 1
               NewElement.AppendChild(nodelist(x).Clone())
            Next
         End SyncLock

      Catch ex As Exception
         Return VerifyDocResults.SignatureVerificationFailure
      End Try

      Return VerifyDocResults.Success

   End Function



   ''' <summary>
   ''' Replaces the key.
   ''' </summary>
   ''' <param name="strSerialized">serialized version of the key</param>
   Private Shared Sub LoadKey(ByVal strSerialized As String)

      Try
         'assign the key from the serialized xml string 
         m_rsa.FromXmlString(strSerialized)
      Catch ex As Exception
         LogDiagnostic(StringTable.ajz(15474), ex, TraceLevel.Verbose)
            Try
               m_rsa.Clear()
            Catch e2 As Exception
               LogDiagnostic(StringTable.ajz(15465), e2, TraceLevel.Verbose)
            End Try
            m_rsa = Nothing

            'Try to recover by resetting the containers.
            Try
               AcquireKey()
            Catch e3 As Exception
               LogDiagnostic(StringTable.ajz(15234), e3, TraceLevel.Verbose)
            End Try
            'Try again
            Try
               m_rsa.FromXmlString(strSerialized)
            Catch e4 As Exception
            LogDiagnostic(StringTable.ajz(15283), e4, TraceLevel.[Error])
            Throw e4
            End Try
      End Try

   End Sub

   ''' <summary>
   ''' Adds the missing entries to the framework's OID table once.
   ''' </summary>
   <System.Security.SecuritySafeCritical> _
   Private Shared Sub InitializeCryptoConfig()
      Static m_AreKeysCleared As Boolean = False

      If (m_AreKeysCleared) Then
         Return
      End If
      m_AreKeysCleared = True

      Dim hash As System.Collections.DictionaryEntry
      Dim StringOID As KeyValuePair(Of String, String)

      Try
         Dim myPermission As System.Security.Permissions.ReflectionPermission

         Try
            myPermission = New System.Security.Permissions.ReflectionPermission(System.Security.Permissions.ReflectionPermissionFlag.MemberAccess)
            myPermission.Assert()
         Catch ex As Exception
         End Try

         Dim CryptoConfigType As Type = GetType(System.Security.Cryptography.CryptoConfig)

         Dim bindingFlags As Reflection.BindingFlags = Reflection.BindingFlags.[Static] Or Reflection.BindingFlags.NonPublic
         Dim stringOIDtoOIDprop As Reflection.PropertyInfo = CryptoConfigType.GetProperty(StringTable.ajz(15270), bindingFlags)
         stringOIDtoOIDprop.GetValue(Nothing, Nothing)

         Dim stringOIDtoOIDfield As Reflection.FieldInfo = CryptoConfigType.GetField(StringTable.ajz(15313), bindingFlags)

         Try
            Dim StringOIDtoOID As Hashtable = CType(stringOIDtoOIDfield.GetValue(Nothing), Hashtable)

            If StringOIDtoOID IsNot Nothing Then

               Dim SOTOcopy As Hashtable = New Hashtable(StringOIDtoOID)

               For Each hash In SOTOcopy
                  If (Not StringOIDtoOID.ContainsKey(hash.Value)) Then
                     StringOIDtoOID.Add(hash.Value, hash.Value)
                  End If
               Next
            End If

         Catch e0046 As Exception
            'Framework 4.6 change
            Dim ManagedStringOIDtoOID As Dictionary(Of String, String) = CType(stringOIDtoOIDfield.GetValue(Nothing), Dictionary(Of String, String))

            If ManagedStringOIDtoOID IsNot Nothing Then

               Dim MSOTOcopy As Dictionary(Of String, String) = New Dictionary(Of String, String)(ManagedStringOIDtoOID)

               For Each StringOID In MSOTOcopy
                  If (Not ManagedStringOIDtoOID.ContainsKey(StringOID.Value)) Then
                     ManagedStringOIDtoOID.Add(StringOID.Value, StringOID.Value)
                  End If
               Next
            End If

         End Try

      Catch e As Exception
      End Try
   End Sub

#End Region ' Methods

End Class 'Class RsaLicenseCrypto
End Namespace 'Namespace Ralnorix.MachineLicense40
