''' <summary>
''' Builds display labels for the outputs of every DisplayDevice and reads data from one of those
''' outputs into a caller's struct array. Both methods flatten the outputs of all devices in the
''' same order and build each label from the output's Name and Title() with the same format string.
''' ReadExtentInto picks one output with a predicate, opens a session and scanner on it for the
''' given path, and picks one scanned item with a second predicate. That item then fills the buffer
''' through a cursor and a Host.
''' </summary>
Friend Module ChunkScanHelpers

    Public Function GetExtentNames() As String()
        Return DisplayDevice.GetAll().SelectMany(Function(m) m.GetOutputs()).
                Select(Function(x) String.Format(StringResolver.Lookup(-2108081228), x.Name, x.Title())).ToArray
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ReadExtentInto(Of TSource As Structure)(buffer() As TSource, path As String, isCompatible As Func(Of String, Boolean), isVersionCompatible As Func(Of Integer, String, Version, Boolean))
        ' A Nothing predicate is replaced by one that accepts everything, so with both left as
        ' Nothing the first output and the first scanned item are used.
        isCompatible = If(isCompatible, New Func(Of String, Boolean)(Function(name) True))
        isVersionCompatible = If(isVersionCompatible, New Func(Of Integer, String, Version, Boolean)(Function(index, name, ver) True))

        ' The index is the position in the flattened output sequence, which is the same order as
        ' the array from GetExtentNames. First throws InvalidOperationException when no output is
        ' accepted.
        Dim package As PackageInfo = DisplayDevice.GetAll().SelectMany(Function(m) m.GetOutputs()).Where(Function(z, index) isVersionCompatible.Invoke(index, String.Format(StringResolver.Lookup(-2108081228), z.Name, z.Title()), z.mzm())).First
        Dim entries As New NativeEntryCollection(package.myy())
        Using session As New HandleSession(New PackageInfo() {package}, entries, Nothing, IntPtr.Zero)
            Using scanner As New nq(session, path)
                scanner.fyv(New PackageInfo() {package}, Nothing, Nothing, IntPtr.Zero)
                Dim items As List(Of abj) = scanner.fyw().ToList()
                Try
                    ' First throws when no item's name is accepted, and the Finally block still
                    ' disposes every scanned item.
                    Dim match As abj = items.First(Function(m) isCompatible.Invoke(m.jaa()))
                    Using cursor As New bdi(Of TSource)(session, DeviceOptions.DVDAudio, buffer)
                        match.jaj(0, cursor)
                        Using target As New Host(session, session.GetItems()(0), bjc.None)
                            target.jbn(match, Nothing, New Long() {cursor.GetPosition()}, Nothing, Nothing)
                            target.jbo()
                            target.jaw(Of TSource)(cursor, buffer, True, Nothing)
                        End Using
                    End Using
                Finally
                    ' The items are not held in Using blocks, so each one is disposed here whether
                    ' the read succeeds or fails.
                    items.ForEach(Sub(item) item.Dispose())
                End Try
            End Using
        End Using
    End Sub

End Module
