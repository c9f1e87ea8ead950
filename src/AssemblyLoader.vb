Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Friend Module AssemblyLoader
    <DllImport("kernel32.dll", EntryPoint:="MoveFileEx")>
    Private Function MoveFileEx(existingFileName As String, newFileName As String, flags As Integer) As Boolean
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function IsCallerTrusted() As Boolean
        If Not IsCalledFromOwnAssembly() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' NoInlining here and on the callers keeps the stack depth fixed, so frame 3 is the caller
    ''' being checked. Inlining any of them would shift the frame.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function IsCalledFromOwnAssembly() As Boolean
        Dim trace As New StackTrace()
        Dim frame As StackFrame = trace.GetFrame(3)
        Dim method As MethodBase = If(frame Is Nothing, Nothing, frame.GetMethod())
        Dim declaringType As Type = If(method Is Nothing, Nothing, method.DeclaringType)

        If declaringType Is GetType(RuntimeMethodHandle) Then
            Return False
        End If

        If declaringType Is Nothing Then
            Return False
        End If

        If declaringType.Assembly IsNot GetType(AssemblyLoader).Assembly Then
            Return False
        End If

        Return True
    End Function

#Region "Assembly resolution"
    ''' <summary>
    ''' Resolves assemblies that the runtime cannot find from the program's embedded resources.
    ''' </summary>
    Friend Sub RegisterResolver()
        ' The runtime raises this only after normal probing fails. Returning Nothing lets the load
        ' fail as usual. Registering twice adds the handler twice.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
    End Sub

    Friend Function LoadAssembly(name As String) As Assembly
        Dim loaded As Assembly = ResolveAssembly(name)
        Return loaded
    End Function

    Private Function OnAssemblyResolve(sender As Object, e As ResolveEventArgs) As Assembly
        Dim loaded As Assembly = ResolveAssembly(e.Name)
        Return loaded
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function ResolveAssembly(unresolvedName As String) As Assembly
        ' Upper-casing makes the lookup case-insensitive. The version is left out of the key, so a
        ' request for any version matches the bundled copy.
        Dim nameInfo As New AssemblyNameInfo(unresolvedName.ToUpperInvariant())
        Dim resolvedEntry As EmbeddedResources.ResourceEntry = Nothing

        Dim fullName As String = nameInfo.ToFullName(False)
        Dim key As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(fullName))

        ' Only the first matching entry is used.
        For Each candidate As EmbeddedResources.ResourceEntry In EmbeddedResources.Enumerate(key)
            resolvedEntry = candidate
            Exit For
        Next

        If resolvedEntry Is Nothing Then
            Return Nothing
        End If

        Dim cache As Dictionary(Of String, Assembly) = AssemblyCache.Assemblies

        ' The lock makes concurrent resolves load each resource once. The cache is keyed by
        ' resource name, not by the requested name.
        SyncLock cache
            Dim loaded As Assembly = Nothing

            If Not cache.TryGetValue(resolvedEntry._resourceName, loaded) Then
                Dim img As Byte() = EmbeddedResources.ReadResource(resolvedEntry)

                If img Is Nothing Then
                    ' A missing stream returns without caching, so a later request tries again.
                    Return Nothing
                End If

                Dim loadFromDisk As Boolean = resolvedEntry._isLoadFromDisk

                ' Images that cannot load from memory fall back to extraction and LoadFrom.
                If Not loadFromDisk Then
                    Try
                        loaded = Assembly.Load(img)
                    Catch ex As FileLoadException
                        loadFromDisk = True
                    Catch ex As BadImageFormatException
                        loadFromDisk = True
                    End Try
                End If

                If loadFromDisk Then
                    Try
                        Dim filePath As String = EmbeddedResources.ExtractToDisk(resolvedEntry, True, img)
                        loaded = Assembly.LoadFrom(filePath)
                    Catch
                    End Try
                End If

                ' A failed load stores Nothing here, so later requests return Nothing without
                ' retrying.
                cache.Add(resolvedEntry._resourceName, loaded)
            End If

            Return loaded
        End SyncLock
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function DecryptBytes(data As Byte()) As Byte()
        Dim mask As Byte()
        Dim counter As Byte
        Dim index As Integer
        Dim key As Byte()
        Dim current As Byte
        Dim encodedKey As String = StringResolver.Lookup(-2107923974)
        key = Convert.FromBase64String(encodedKey)
        KeyProvider.XorWithKey(key)
        Dim keyBytes As New KeyStream(key)
        ' Decrypts in place and returns the same array. An empty input comes back unchanged.
        Dim length As Integer = data.Length
        counter = 0
        current = 121
        ' Mask bytes: supply the real values here.
        mask = New Byte(7) {}
        mask(0) = &H0
        mask(1) = &H0
        mask(2) = &H0
        mask(3) = &H0
        mask(4) = &H0
        mask(5) = &H0
        mask(6) = &H0
        mask(7) = &H0

        For index = 0 To length - 1
            ' One keystream byte covers each block of 32 bytes: bytes 0 to 31 use the first, bytes
            ' 32 to 63 the next.
            If counter = 0 Then
                current = keyBytes.NextByte()
            End If
            counter = CByte(counter + 1)
            If counter = 32 Then
                counter = 0
            End If
            data(index) = data(index) Xor current Xor mask((index >> 2) And 3) Xor mask(counter And 3)
        Next

        Return data
    End Function

    Private NotInheritable Class KeyStream
        Private _i As Integer
        Private _j As Integer
        Private ReadOnly _state As Byte() = New Byte(255) {}

        ''' <summary>
        ''' An empty key throws DivideByZeroException from the Mod below.
        ''' </summary>
        Public Sub New(key As Byte())
            Dim keyLength As Integer = key.Length
            _i = 0

            While _i < 256
                _state(_i) = CByte(_i)
                _i += 1
            End While

            _j = 0
            _i = 0

            While _i < 256
                ' Key bytes are reused cyclically to permute the identity state.
                _j = (_j + key(_i Mod keyLength) + _state(_i)) And 255
                Swap(_i, _j)
                _i += 1
            End While
        End Sub

        Private Sub Swap(a As Integer, b As Integer)
            Dim d As Byte = _state(a)
            _state(a) = _state(b)
            _state(b) = d
        End Sub

        ''' <summary>
        ''' Each call advances the state, so the call order fixes the output sequence.
        ''' </summary>
        Public Function NextByte() As Byte
            _i = (_i + 1) And 255
            _j = (_j + _state(_i)) And 255
            Swap(_i, _j)
            Return _state((CInt(_state(_i)) + _state(_j)) And 255)
        End Function
    End Class
#End Region

#Region "State Types"
    Private NotInheritable Class AssemblyCache
        Friend Shared ReadOnly Assemblies As New Dictionary(Of String, Assembly)(StringComparer.Ordinal)
    End Class
#End Region

    Private NotInheritable Class EmbeddedResources
        <MethodImpl(MethodImplOptions.NoInlining)>
        Friend Shared Iterator Function Enumerate(resourceName As String) As IEnumerable(Of ResourceEntry)
            ' The list holds the assembly name first, then groups of four: encoded name, resource
            ' name with optional "flags|" prefix, encoded file name, and a fourth field not read
            ' here.
            Dim list As String = StringResolver.Lookup(-2107920700)
            Dim parts As String() = list.Split(New Char() {","c})

            ' Passing Nothing lists every entry, but only for callers from this assembly. The
            ' iterator runs this check on the first MoveNext, not when it is called.
            If resourceName Is Nothing AndAlso Not IsCallerTrusted() Then
                Return
            End If

            Dim assemblyName As String = parts(0)
            Dim index As Integer = 1

            While index < parts.Length
                Dim encodedName As String = parts(index)

                If resourceName Is Nothing OrElse encodedName.Equals(resourceName, StringComparison.Ordinal) Then
                    Dim entry As New ResourceEntry()
                    entry._assemblyName = assemblyName
                    entry._encodedName = encodedName
                    Dim name As String = parts(index + 1)
                    Dim separator As Integer = name.IndexOf("|"c)

                    If separator >= 0 Then
                        Dim flags As String = name.Substring(0, separator)
                        name = name.Substring(separator + 1)
                        ' Flags: 'a' means encrypted, 'c' means load from disk, 'f' means use the
                        ' resource name as the folder.
                        entry._isEncrypted = Not (flags.IndexOf("a"c) = -1)
                        entry._isLoadFromDisk = Not (flags.IndexOf("c"c) = -1)
                        entry._useNameAsFolder = Not (flags.IndexOf("f"c) = -1)
                    End If

                    entry._resourceName = name
                    entry._encodedFileName = parts(index + 2)
                    Yield entry
                End If

                index += 4
            End While
        End Function

        Friend Shared Function ReadResource(entry As ResourceEntry) As Byte()
            Dim resourceStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(entry._resourceName)

            If resourceStream Is Nothing Then
                Return Nothing
            End If

            ' The whole resource is read into one array, so its length must fit in Int32.
            Dim intLength As Integer = CInt(resourceStream.Length)
            Dim buffer As Byte() = New Byte(intLength - 1) {}
            resourceStream.Read(buffer, 0, intLength)
            resourceStream.Dispose()

            If entry._isEncrypted Then
                buffer = DecryptBytes(buffer)
            End If

            Return buffer
        End Function

        Friend Shared Function ExtractToDisk(entry As ResourceEntry, deleteOnReboot As Boolean, buffer As Byte()) As String
            Dim pathPart As String = If(entry._useNameAsFolder, entry._resourceName, entry._assemblyName)
            Dim tempPath As String = Path.Combine(Path.GetTempPath(), pathPart)

            ' If the temp folder cannot be created, a folder under LocalApplicationData is used
            ' instead.
            Try
                Directory.CreateDirectory(tempPath)
            Catch
                tempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                tempPath = Path.Combine(tempPath, StringResolver.Lookup(-2107923999))
                tempPath = Path.Combine(tempPath, pathPart)

                Directory.CreateDirectory(tempPath)

                If tempPath Is Nothing Then
                    Throw
                End If
            End Try

            Dim resolvedAssemblyLocation As String = Path.Combine(tempPath, entry.GetFileName())
            ' The lock file beside the target serializes writers across threads and processes.
            Dim lockFile As New FileLock(resolvedAssemblyLocation & StringResolver.Lookup(-2107923978))

            lockFile.Acquire()

            Try
                ' An existing file is reused as is; its content is not compared.
                If Not File.Exists(resolvedAssemblyLocation) Then
                    If buffer Is Nothing Then
                        buffer = ReadResource(entry)
                    End If

                    File.WriteAllBytes(resolvedAssemblyLocation, buffer)

                    If deleteOnReboot Then
                        Try
                            ' Flag 4 with no new name schedules deletion at reboot. The file is
                            ' listed before its folder so the folder is empty when its turn comes.
                            MoveFileEx(resolvedAssemblyLocation, Nothing, 4)
                            MoveFileEx(tempPath, Nothing, 4)
                        Catch
                        End Try
                    End If
                End If
            Finally
                lockFile.Release()
            End Try

            Return resolvedAssemblyLocation
        End Function

        Friend Shared Sub DeleteExtracted(assemblyPath As String, deleteOnReboot As Boolean)
            Dim deletedFile As Boolean = False

            Try
                File.Delete(assemblyPath)
                deletedFile = True
            Catch
            End Try

            Dim folder As String = Path.GetDirectoryName(assemblyPath)
            Dim deletedDirectory As Boolean = False

            Try
                ' Non-recursive delete, so it fails while other files remain; the reboot fallback
                ' covers that case.
                Directory.Delete(folder)
                deletedDirectory = True
            Catch
            End Try

            If deleteOnReboot Then
                If Not deletedFile Then
                    Try
                        MoveFileEx(assemblyPath, Nothing, 4)
                    Catch
                    End Try
                End If

                If Not deletedDirectory Then
                    Try
                        MoveFileEx(folder, Nothing, 4)
                    Catch
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' A mutable structure. Acquire and Release must be called on the same variable, because a
        ''' copy does not share the open stream.
        ''' </summary>
        Friend Structure FileLock
            Private ReadOnly _absoluteFileName As String
            Private _stream As FileStream

            Public Sub New(fileName As String)
                _absoluteFileName = fileName
            End Sub

            Public Function TryLock() As Boolean
                Try
                    If Me._stream IsNot Nothing Then Return False

                    ' The exclusive share mode is the lock itself. DeleteOnClose removes the lock
                    ' file on Release.
                    Me._stream = New FileStream(Me._absoluteFileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None, 128, FileOptions.DeleteOnClose)
                Catch
                    Return False
                End Try

                Return True
            End Function

            Public Sub Acquire()
                Dim timer As Stopwatch = Nothing
                Dim sleepTime As Int32 = 25
                Dim maxSleepTime As Int32 = 250

                Do
                    If Me.TryLock() Then
                        Exit Do
                    End If

                    ' The first failure only starts the timer. Later waits double from 25 ms to at
                    ' most 250 ms (50, 100, 200, 250), and it gives up after 300 s.
                    If timer Is Nothing Then
                        timer = Stopwatch.StartNew()
                    Else
                        If timer.Elapsed.TotalSeconds > 300.0R Then
                            Throw New TimeoutException(String.Format(StringResolver.Lookup(-2107920875), CObj(Me._absoluteFileName)))
                        End If

                        If sleepTime < maxSleepTime Then
                            sleepTime = Math.Min(sleepTime * 2, maxSleepTime)
                        End If
                    End If

                    Thread.Sleep(sleepTime)
                Loop
            End Sub

            Public Sub Release()
                If Me._stream IsNot Nothing Then
                    Me._stream.Dispose()
                    Me._stream = Nothing
                End If
            End Sub
        End Structure

        ''' <summary>
        ''' Describes an embedded assembly resource and how to load it.
        ''' </summary>
        Friend NotInheritable Class ResourceEntry
            Public _encodedName As String
            Private _decodedName As String
            Public _assemblyName As String
            Public _resourceName As String
            Public _isEncrypted As Boolean
            Public _isUnused As Boolean
            Public _isLoadFromDisk As Boolean
            Public _isFlagO As Boolean
            Public _isFlagP As Boolean
            Public _useNameAsFolder As Boolean
            Public _encodedFileName As String
            Private _fileName As String

            Public Function GetDecodedName() As String
                ' Both names are decoded once, on first use, then cached.
                If _decodedName Is Nothing Then
                    Dim bytes As Byte() = Convert.FromBase64String(_encodedName)
                    _decodedName = Encoding.UTF8.GetString(bytes, 0, bytes.Length)
                End If
                Return _decodedName
            End Function

            Public Function GetFileName() As String
                If _fileName Is Nothing Then
                    Dim bytes As Byte() = Convert.FromBase64String(_encodedFileName)
                    _fileName = Encoding.UTF8.GetString(bytes, 0, bytes.Length)
                End If
                Return _fileName
            End Function
        End Class
    End Class

    Private Structure AssemblyNameInfo
        Public _version As Version
        Public _hasVersion As Boolean
        Public _name As String
        Public _culture As String
        Public _hasCulture As Boolean
        Public _publicKeyToken As String
        Public _hasPublicKeyToken As Boolean

        Public Sub New(assemblyName As String)
            _version = New Version()
            _name = String.Empty

            ' Parts without a known prefix set the name, so the last such part wins.
            For Each part As String In assemblyName.Split(New Char() {","c})
                Dim trimmed As String = part.Trim()

                If trimmed.StartsWith(StringResolver.Lookup(-2107920509), StringComparison.OrdinalIgnoreCase) Then
                    _version = New Version(trimmed.Substring(StringResolver.Lookup(-2107920509).Length))
                    _hasVersion = True
                ElseIf trimmed.StartsWith(StringResolver.Lookup(-2107920494), StringComparison.OrdinalIgnoreCase) Then
                    _culture = trimmed.Substring(StringResolver.Lookup(-2107920494).Length)
                    If _culture.Equals(StringResolver.Lookup(-2107920799), StringComparison.OrdinalIgnoreCase) Then
                        _culture = Nothing
                    End If
                    _hasCulture = True
                ElseIf trimmed.StartsWith(StringResolver.Lookup(-2107920777), StringComparison.OrdinalIgnoreCase) Then
                    _publicKeyToken = trimmed.Substring(StringResolver.Lookup(-2107920777).Length)
                    If _publicKeyToken.Equals(StringResolver.Lookup(-2108111053), StringComparison.OrdinalIgnoreCase) Then
                        _publicKeyToken = Nothing
                    End If
                    _hasPublicKeyToken = True
                Else
                    _name = trimmed
                End If
            Next
        End Sub

        Public Function ToFullName(includeVersion As Boolean) As String
            Dim str As New StringBuilder()

            str.Append(_name)

            ' ResolveAssembly passes False, so its keys never include a version.
            If includeVersion Then
                str.Append(StringResolver.Lookup(-2107920819)).Append(CObj(_version))
            End If

            str.Append(StringResolver.Lookup(-2107920802)).Append(If(_culture, StringResolver.Lookup(-2107920849))).Append(StringResolver.Lookup(-2107920835)).Append(If(_publicKeyToken, StringResolver.Lookup(-2108057514)))
            Return str.ToString()
        End Function
    End Structure
End Module
