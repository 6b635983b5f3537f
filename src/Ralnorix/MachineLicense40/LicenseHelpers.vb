' Finds where a named license file lives and supplies helpers used around it: trace output, name
' validation and a StringWriter that reports a chosen encoding. ResolveLicenseFile picks the
' assembly to probe from and an optional base folder, then hands both to ProbeLicenseFile.
' ProbeLicenseFile tries candidate folders in a fixed order and returns the first existing file,
' or else a path where one may be created. Candidate folders seen along the way are kept in a
' four-slot array so that, on Windows 6 and later, GetCommonDataFolder can map each into the
' common application data folder for a second probe. Diagnostic messages go through WriteTrace to
' the shared Log source.
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Runtime.CompilerServices

Namespace Ralnorix.MachineLicense40
    Friend Class LicenseHelpers
        ''' <summary>
        ''' Created with an Error filter, so the Verbose messages written in this class are dropped
        ''' unless the source's switch level is raised through configuration.
        ''' </summary>
        Friend Shared Log As New System.Diagnostics.TraceSource(StringTable.GetString(14481), System.Diagnostics.SourceLevels.Error)

        ''' <summary>
        ''' Walks up the stack and returns the first assembly that is not this one.
        ''' </summary>
        Friend Shared Function GetCallingAssembly() As Reflection.Assembly
            ' Starts at frame 2 to skip this method's own frame and its direct caller, then walks
            ' outward until a frame's declaring type belongs to another assembly.
            Dim FrameIndex As Integer = 2
            Do
                Dim CurrAssembly = Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Do
                    Dim StackFrame As New Diagnostics.StackFrame(FrameIndex)
                    Dim FrameAssembly = StackFrame.GetMethod.ReflectedType.Assembly.GetName.Name
                    If FrameAssembly <> CurrAssembly Then Return StackFrame.GetMethod.ReflectedType.Assembly
                    FrameIndex += 1
                Loop
            Loop
        End Function

        ''' <summary>
        ''' Allows specification of the trace level
        ''' </summary>
        ''' <param name="sout">The string to output</param>
        ''' <param name="e">The exception if any to output</param>
        ''' <param name="lvl">The trace level to output it at.</param>
        ''' <remarks></remarks>
        Friend Shared Sub WriteTrace(ByVal sout As String, ByVal e As Exception, ByVal lvl As System.Diagnostics.TraceLevel)
            ' Maps the TraceLevel onto a TraceEventType and wraps the message and exception in one
            ' entry object, always with event id 0.
            Log.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(lvl), 0, New DiagnosticLogEntry(sout, e))
        End Sub

        ''' <summary>
        ''' Returns the default location for the license file.
        ''' </summary>
        ''' <param name="applicationName">A string for the name of the component to load.</param>
        ''' <param name="machineKey">Passed on to the probing function.</param>
        ''' <returns>A string containing the path to the license file.</returns>
        Friend Shared Function ResolveLicenseFile(applicationName As String, Optional machineKey As Boolean = False) As String
            Dim AppPath As String = Nothing
            Dim licenseExists As Boolean = False

            ' Any exception while resolving is swallowed, so callers get whatever AppPath held at
            ' that moment, which is Nothing if probing itself failed.
            Try
                Dim caller As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                ' When this assembly's lowercased location contains the table string, probing uses
                ' this assembly plus a fixed folder under the AppDomain base directory; otherwise
                ' it uses the first outside caller and no base folder.
                If caller.Location <> "" AndAlso caller.Location.ToLower.IndexOf(StringTable.GetString(14492)) >= 0 Then
                    WriteTrace(StringTable.GetString(14516), Nothing, TraceLevel.Verbose)
                    AppPath = ProbeLicenseFile(caller, System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, StringTable.GetString(14508)), applicationName, machineKey, licenseExists)
                Else
                    caller = GetCallingAssembly()
                    ' The licenseExists result is not passed on; only the path is returned.
                    AppPath = ProbeLicenseFile(caller, Nothing, applicationName, machineKey, licenseExists)
                End If
                WriteTrace(StringTable.GetString(14544) & AppPath, Nothing, TraceLevel.Verbose)
                Return AppPath
            Catch ex As Exception
                Return AppPath
            End Try
        End Function

        ''' <summary>
        ''' Returns the location for the license file.
        ''' </summary>
        ''' <param name="caller">The assembly attempting the call.</param>
        ''' <param name="basePath">The location to override when the license needs to be in the caller path.</param>
        ''' <param name="applicationName">The filename.</param>
        ''' <param name="machineKey">When set, no folder is created.</param>
        ''' <param name="licenseExists">Set to False when the returned file does not exist.</param>
        ''' <returns>
        ''' A string containing the path to the license file.
        ''' </returns>
        ''' <remarks>
        ''' Under Windows 6+, the Common Application Data folder is also used.
        ''' </remarks>
        Friend Shared Function ProbeLicenseFile(caller As Reflection.Assembly, basePath As String, ByVal applicationName As String, ByVal machineKey As Boolean, ByRef licenseExists As Boolean) As String

            Dim strAppPath As String = Nothing
            Dim appPaths(3) As String

            ' Stays True for every early return below, since each of those returns a file that was
            ' just seen to exist.
            licenseExists = True

            ' When a DlsProvider context is set, its type resolution service is asked where the
            ' caller assembly sits, and that folder is probed first.
            If DlsProvider._currentContext IsNot Nothing Then
                WriteTrace(StringTable.GetString(14542), Nothing, TraceLevel.Verbose)

                Dim TypeResolvServ = DirectCast(DlsProvider._currentContext.GetService(GetType(ITypeResolutionService)), ITypeResolutionService)

                If TypeResolvServ IsNot Nothing Then

                    strAppPath = TypeResolvServ.GetPathOfAssembly(caller.GetName)

                    WriteTrace(StringTable.GetString(14569) & strAppPath, Nothing, TraceLevel.Verbose)
                    If strAppPath <> "" Then
                        ' The path is read as a URI and DirectoryInfo.Parent gives the containing
                        ' folder: a URI for C:\App\bin\x.dll yields LocalPath C:\App\bin\x.dll and
                        ' Parent C:\App\bin.
                        Dim licenseUri = New Uri(strAppPath)
                        Dim licenseDir = New System.IO.DirectoryInfo(licenseUri.LocalPath)
                        Dim flePath As New System.IO.FileInfo(licenseDir.Parent.FullName & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340))

                        ' Slot 0 remembers the design-time folder even when no file is found
                        ' there, for the common-data probe later.
                        appPaths(0) = licenseDir.Parent.FullName

                        WriteTrace(StringTable.GetString(14350) & licenseDir.Parent.FullName, Nothing, TraceLevel.Verbose)

                        If System.IO.File.Exists(flePath.FullName) Then
                            Return flePath.FullName()
                        End If
                    End If
                End If

            End If

            ' In Visual Basic a Nothing string compares equal to "", so a Nothing basePath skips
            ' this step.
            If basePath <> "" Then
                strAppPath = basePath & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340)
                WriteTrace(StringTable.GetString(14393) & strAppPath, Nothing, TraceLevel.Verbose)

                ' Slot 3 holds the base folder; being the highest slot, it wins when a folder to
                ' create is chosen later.
                appPaths(3) = basePath

                ' File-system errors here are ignored so probing moves on to the next candidate.
                Try
                    If System.IO.File.Exists(strAppPath) Then
                        Return strAppPath
                    End If
                Catch
                End Try
            End If

            If caller.Location <> "" Then
                ' Slot 1 is the folder holding the caller assembly's file.
                appPaths(1) = System.IO.Path.GetDirectoryName(caller.Location)
                strAppPath = System.IO.Path.GetDirectoryName(caller.Location) & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340)

                WriteTrace(StringTable.GetString(14379) & appPaths(1), Nothing, TraceLevel.Verbose)

                Try
                    If System.IO.File.Exists(strAppPath) Then
                        Return strAppPath
                    End If
                Catch
                End Try
            End If

            If caller.CodeBase <> "" Then
                Try
                    Dim licenseUri = New Uri(strAppPath)
                    Dim licenseDir = New System.IO.DirectoryInfo(licenseUri.LocalPath)
                    Dim flePath As New System.IO.FileInfo(licenseDir.Parent.FullName & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340))

                    ' Slot 2 feeds the common-data probe below.
                    appPaths(2) = licenseDir.Parent.FullName
                    WriteTrace(StringTable.GetString(14428) & appPaths(2), Nothing, TraceLevel.Verbose)

                    If System.IO.File.Exists(strAppPath) Then
                        Return strAppPath
                    End If
                Catch
                End Try
            End If

            If System.Environment.OSVersion.Version.Major >= 6 Then
                'Windows 6+.
                Try
                    Dim strAppFolder As String = ""

                    ' Probes the common-data equivalent of each recorded folder in slot order 0,
                    ' 1, 2, 3, returning the first existing file.
                    For Each strAppFolder In appPaths
                        If strAppFolder <> "" Then
                            strAppPath = GetCommonDataFolder(strAppFolder) & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340)
                            If System.IO.File.Exists(strAppPath) Then
                                Return strAppPath
                            End If
                        End If
                    Next

                    strAppFolder = ""
                    ' If nothing was found, the highest non-empty slot is chosen as the folder to
                    ' hand out. For slots {design dir, caller dir, empty, base dir}, the base
                    ' dir's common-data folder is picked.
                    For FolderIndex As Integer = 3 To 0 Step -1
                        If appPaths(FolderIndex) <> "" Then
                            strAppFolder = GetCommonDataFolder(appPaths(FolderIndex))
                            Exit For
                        End If
                    Next

                    If strAppFolder <> "" Then
                        strAppPath = strAppFolder & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340)
                        ' A missing folder is created only when machineKey is False; the path is
                        ' then returned with licenseExists False because the folder is new. With
                        ' machineKey True the Else branch returns the path without creating
                        ' anything.
                        If Not System.IO.Directory.Exists(strAppFolder) And Not machineKey Then
                            Try
                                WriteTrace(StringTable.GetString(14454) & strAppFolder, Nothing, TraceLevel.Verbose)
                                System.IO.Directory.CreateDirectory(strAppFolder)
                                licenseExists = False
                                Return strAppPath
                            Catch createEx As Exception
                            End Try
                        Else
                            If Not System.IO.File.Exists(strAppPath) Then
                                licenseExists = False
                            End If
                            Return strAppPath
                        End If
                    End If

                Catch ex As Exception
                    ' Exceptions from this block propagate to the caller; ResolveLicenseFile
                    ' catches them and returns Nothing.
                    Throw ex
                End Try
            End If

            ' Final fallback: the folder containing this assembly, taken from its CodeBase URI as
            ' above. The path is returned even if no file is there, with licenseExists False.
            strAppPath = Reflection.Assembly.GetExecutingAssembly.CodeBase
            WriteTrace(StringTable.GetString(14442) & strAppPath, Nothing, TraceLevel.Verbose)

            Try
                Dim licenseUri = New Uri(strAppPath)
                Dim licenseDir = New System.IO.DirectoryInfo(licenseUri.LocalPath)
                Dim flePath As New System.IO.FileInfo(licenseDir.Parent.FullName & StringTable.GetString(14342) & applicationName & StringTable.GetString(14340))

                If Not System.IO.File.Exists(flePath.FullName) Then
                    licenseExists = False
                End If

                Return flePath.FullName
            Catch
                ' A CodeBase that cannot be parsed gives Nothing with licenseExists False.
                licenseExists = False
                Return Nothing
            End Try
        End Function

        Private Shared Function GetCommonDataFolder(ByVal strFolder As String) As String
            Dim s As String
            ' Both directory separators and a further table string are replaced with one table
            ' string. This turns the whole folder path into a single folder name under
            ' CommonApplicationData, so each probed folder gets its own entry there.
            strFolder = strFolder.Replace(System.IO.Path.DirectorySeparatorChar, StringTable.GetString(14218))
            strFolder = strFolder.Replace(System.IO.Path.AltDirectorySeparatorChar, StringTable.GetString(14218))
            strFolder = strFolder.Replace(StringTable.GetString(14216), StringTable.GetString(14218))
            s = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.GetString(14222) & strFolder
            Return s
        End Function

        Friend Shared Function WrapLicenseName(ByVal v As String) As String
            ' Surrounds the value with two fixed table strings.
            Return StringTable.GetString(14220) & v & StringTable.GetString(14267)
        End Function

        ''' <summary>
        ''' Ensure that the strings contain only safe characters.
        ''' </summary>
        ''' <param name="strApplication">The string naming the application</param>
        ''' <param name="aFeature">One or more features to validate.</param>
        ''' <remarks>Throws an exception if either the application or a feature
        ''' contains unsafe data.</remarks>
        Friend Shared Sub ValidateNames(ByVal strApplication As String, aFeature() As String)

            ' Static makes the pattern a single instance built on first use and shared by later
            ' calls.
            Static safeNamePattern As New System.Text.RegularExpressions.Regex(StringTable.GetString(14269))

            ' The application name is checked before any feature: it must be non-empty, at most 50
            ' characters and match the pattern. Nothing counts as "" here, so it fails as
            ' UnsafeString.
            If strApplication = "" OrElse strApplication.Length > 50 OrElse Not safeNamePattern.IsMatch(strApplication) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.UnsafeString, strApplication)
            End If

            ' Features may be up to 64 characters. The first bad one throws, with the application
            ' name and feature joined in the message. An empty array passes once the application
            ' name is valid.
            For Each Feature As String In aFeature
                If Feature = "" OrElse Feature.Length > 64 OrElse Not safeNamePattern.IsMatch(Feature) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.UnsafeString, strApplication & StringTable.GetString(14253) & Feature)
                End If
            Next
        End Sub

        Friend Shared Sub ValidateName(ByVal strApplication As String, ByVal strFeature As String)
            ' Wraps the single feature in a one-element array so both entry points share one set
            ' of rules.
            ValidateNames(strApplication, New String() {strFeature})
        End Sub

    End Class

    ''' <summary>
    ''' StringWriter itself always reports UTF-16. Overriding Encoding lets code that reads the
    ''' writer's Encoding see the one passed in, though the text is still held as a .NET string.
    ''' </summary>
    Friend Class EncodingStringWriter
        Inherits IO.StringWriter

        Private m_Encoding As System.Text.Encoding
        Public Sub New(ByVal encoding As System.Text.Encoding)
            MyBase.New()
            m_Encoding = encoding
        End Sub

        Public Sub New(ByVal builder As System.Text.StringBuilder, ByVal encoding As System.Text.Encoding)
            MyBase.New(builder)
            m_Encoding = encoding
        End Sub

        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return m_Encoding
            End Get
        End Property
    End Class

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Field)> Class ObfuscateAttribute : Inherits Attribute

    End Class
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method Or AttributeTargets.Field Or AttributeTargets.Parameter)> Class DoNotObfuscateAttribute : Inherits Attribute

    End Class
    ''' <summary>
    ''' AllowMultiple lets the attribute appear several times on one assembly, each with its own
    ''' string argument.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
    Class ObfuscateBlockAttribute : Inherits Attribute
        Private _punc As String
        Public Sub New(punc As String)
            _punc = punc
        End Sub
    End Class

End Namespace
