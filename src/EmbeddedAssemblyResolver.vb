' Loads assemblies on demand from a name table built once from a looked-up string, and answers
' only requests raised for the assembly that contains this module. RegisterResolver hooks the
' AppDomain's ResourceResolve event. OnResourceResolve filters each request and guards against
' re-entry, then ResolveAssembly builds the table on first use and passes the request to a
' LazyAssembly that loads its assembly once and caches it.
Imports System.Reflection

Friend Module EmbeddedAssemblyResolver

    Private ReadOnly _ownAssembly As System.Reflection.Assembly = GetType(EmbeddedAssemblyResolver).Assembly
    Private files As Dictionary(Of String, LazyAssembly)
    ''' <summary>
    ''' Per-thread flag that is set while ResolveAssembly runs, so a resolve event raised on the
    ''' same thread during a load returns Nothing instead of recursing.
    ''' </summary>
    <ThreadStatic>
    Private busy As Boolean

    Friend Sub RegisterResolver()
        AddHandler AppDomain.CurrentDomain.ResourceResolve, AddressOf OnResourceResolve
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function OnResourceResolve(sender As Object, e As ResolveEventArgs) As Assembly
        ' Requests from any other assembly are left to other handlers.
        If e.RequestingAssembly IsNot _ownAssembly Then
            Return Nothing
        End If

        If busy Then
            Return Nothing
        End If

        Return ResolveAssembly(e.Name)
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function ResolveAssembly(name As String) As Assembly
        busy = True

        Try
            EnsureFiles()

            Dim state As LazyAssembly = Nothing
            ' Keys compare ordinally, so a name must match exactly in case and spelling, and an
            ' unknown name yields Nothing.
            If Not files.TryGetValue(name, state) Then
                Return Nothing
            End If

            Return state.GetAssembly()
        Finally
            ' Clearing the flag in Finally lets the thread resolve again even after a load throws.
            busy = False
        End Try

    End Function

    Private Sub EnsureFiles()
        If files IsNot Nothing Then
            Exit Sub
        End If

        SyncLock _ownAssembly
            If files IsNot Nothing Then
                Exit Sub
            End If

            ' Entries are separated by colons and have the form path|key1|key2. The first bar part
            ' names what to load, and every later part becomes a key for the same LazyAssembly, so
            ' one load serves several names. A repeated key makes Add throw.
            Dim data As String() = StringResolver.Lookup(-2107920456).Split(":"c)
            Dim count As Integer = data.Length

            Dim value As New Dictionary(Of String, LazyAssembly)(17, StringComparer.Ordinal)

            For i As Integer = 0 To count - 1
                Dim datum As String = data(i)

                Dim parts As String() = datum.Split("|"c)
                Dim state As New LazyAssembly(parts(0))

                Dim partCount As Integer = parts.Length
                For j As Integer = 1 To partCount - 1
                    Dim key As String = parts(j)

                    value.Add(key, state)
                Next
            Next

            ' The table is assigned only after it is fully filled, so the unlocked check at the
            ' top never sees a partial table.
            files = value
        End SyncLock
    End Sub

    Private NotInheritable Class LazyAssembly

        Private ReadOnly _path As String
        Private _loaded As Assembly

        Friend Sub New(path As String)
            Me._path = path
        End Sub

        Friend Function GetAssembly() As Assembly
            If _loaded IsNot Nothing Then
                Return _loaded
            End If

            SyncLock Me
                If _loaded IsNot Nothing Then
                    Return _loaded
                End If

                _loaded = LoadByName(_path)
            End SyncLock

            Return _loaded
        End Function

        Private Shared Function LoadByName(name As String) As Assembly
            ' Falls back to Assembly.Load when AssemblyLoader returns Nothing.
            Return If(AssemblyLoader.LoadAssembly(name), Assembly.Load(name))
        End Function

    End Class

End Module
