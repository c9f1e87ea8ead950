' Defines an abstract bindable view item and a generic key-to-many-values map. The item keeps its
' deleted and modified states as bits in one byte. It raises property-change events on the
' dispatcher of DisplayHelpers._currentDevice. It writes and reads its deleted state as a single
' byte through position 0 of the shared BinaryIo.Buffer. The map stores one List per key in a
' Dictionary that uses the comparer passed in, and lookups return lazy iterators or read-only
' wrappers over those lists.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports System.Windows

<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
Public MustInherit Class ViewItemBase
    Implements INotifyPropertyChanged

#Region "Fields, State"
    ''' <summary>
    ''' Each setter below clears and sets only its own bit, so the two states are independent: with
    ''' Modified set (2), SetDeleted(True) gives 3 and SetDeleted(False) returns it to 2.
    ''' </summary>
    Private _flags As ItemFlags
    Private Enum ItemFlags As Byte
        Deleted = 1
        Modified = 2
    End Enum
#End Region

#Region "IsChecked related"
    ''' <summary>
    ''' Nullable lets derived items report a third, indeterminate checked state alongside True and
    ''' False.
    ''' </summary>
    Public MustOverride Property IsChecked As Nullable(Of Boolean)
    Friend MustOverride Sub SetCheckedState(ByVal value As Nullable(Of Boolean))
    Friend MustOverride Sub ChangeCheckedState(ByVal oldValue As Nullable(Of Boolean), ByVal newValue As Nullable(Of Boolean))
#End Region

#Region "IsDeleted related"
    Friend Shared Counter As Integer = 0
    ''' <summary>
    ''' Overridable, so DisplayIsDeleted and Serialize follow any derived override rather than
    ''' reading the bit directly.
    ''' </summary>
    Friend Overridable Function IsDeleted() As Boolean
        Return (_flags And ItemFlags.Deleted) <> 0
    End Function
    Friend Overridable Sub SetDeleted(ByVal deleted As Boolean)
        ' Clearing first makes the call idempotent and lets False undo an earlier True.
        _flags = _flags And Not ItemFlags.Deleted
        If deleted Then
            _flags = _flags Or ItemFlags.Deleted
        End If
    End Sub
    Protected Function IsModified() As Boolean
        Return (_flags And ItemFlags.Modified) <> 0
    End Function
    Protected Sub SetModified(ByVal modified As Boolean)
        _flags = _flags And Not ItemFlags.Modified
        If modified Then
            _flags = _flags Or ItemFlags.Modified
        End If
    End Sub
    ''' <summary>
    ''' Collapsed when not deleted and Visible when deleted; the setter always throws, so a two-way
    ''' binding cannot write it.
    ''' </summary>
    Public Property DisplayIsDeleted As Visibility
        Get
            If Not IsDeleted() Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
        Set(value As Visibility)
            Throw New System.InvalidOperationException
        End Set
    End Property

#End Region

#Region "INotifyPropertyChanged related"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' On the dispatcher thread the event is raised directly; otherwise Invoke marshals it
    ''' synchronously, blocking the caller until handlers finish.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        If DisplayHelpers._currentDevice.Dispatcher.CheckAccess() Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Else
            DisplayHelpers._currentDevice.Dispatcher.Invoke(CType(New Action(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))), [Delegate]))
        End If
    End Sub
#End Region

#Region "Further IsSelected related"
    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' Raising only on an actual change avoids redundant notifications when the same value
            ' is assigned again.
            If Me._isSelected <> value Then
                Me._isSelected = value
                Me.RaisePropertyChanged(StringResolver.Lookup(-2108065182))
            End If
        End Set
    End Property
#End Region

#Region "Serialization"
    ''' <summary>
    ''' Writes one byte from position 0 of BinaryIo.Buffer: 1 if the item is deleted, 0 if not.
    ''' </summary>
    Friend Overridable Sub Serialize()
        Dim result As Boolean = Me.IsDeleted()
        If result Then
            BinaryIo.Buffer(0) = 1
        Else
            BinaryIo.Buffer(0) = 0
        End If

        ' Exactly one byte is written, matching the single-byte read in Deserialize.
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
    End Sub

    Friend Overridable Sub Deserialize(scanner As IScanner)
        Dim value As Boolean
        Dim self As ViewItemBase = Me
        value = False
        ' Only 0 and 1 are accepted; any other byte throws before SetDeleted runs, so the item's
        ' state is left unchanged on bad input.
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        If BinaryIo.Buffer(0) = 0 Then
            value = False
        ElseIf BinaryIo.Buffer(0) = 1 Then
            value = True
        Else
            Throw New InvalidOperationException(
                StringResolver.Lookup(-2108160375)
            )
        End If
        Dim deleted As Boolean
        deleted = value
        self.SetDeleted(deleted)
    End Sub
#End Region

End Class

''' <summary>
''' Keeps insertion order per key; keys appear only after their first value is added through
''' AddValue.
''' </summary>
Friend NotInheritable Class MultiValueMap2(Of TKey, TValue)
    Inherits TextNode

#Region "Fields, State"

    Private _map As Dictionary(Of TKey, List(Of TValue))

#End Region

#Region "Construction"

    Friend Sub New(ByVal comparer As IEqualityComparer(Of TKey))
        Me._map = New Dictionary(Of TKey, List(Of TValue))(comparer)
    End Sub

#End Region

#Region "Add stuff"

    Friend Sub AddValue(ByVal key As TKey, ByVal value As TValue)
        Dim values As List(Of TValue) = Nothing
        ' The list is created on a key's first value, e.g. AddValue(k,1) then AddValue(k,2) leaves
        ' k mapped to [1,2].
        If Not Me._map.TryGetValue(key, values) Then
            values = New List(Of TValue)()
            Me._map(key) = values
        End If

        values.Add(value)
    End Sub

    ''' <summary>
    ''' An empty sequence adds nothing and creates no key.
    ''' </summary>
    Friend Sub AddValues(ByVal key As TKey, ByVal values As IEnumerable(Of TValue))
        For Each value As TValue In values
            Me.AddValue(key, value)
        Next
    End Sub

#End Region

#Region "Queries and Lookups"

    Friend Function HasKey(ByVal key As TKey) As Boolean
        Return Me._map.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Deferred: a missing key yields an empty sequence instead of throwing.
    ''' </summary>
    Friend Iterator Function GetValues(ByVal key As TKey) As IEnumerable(Of TValue)
        Dim values As List(Of TValue) = Nothing
        If Me._map.TryGetValue(key, values) Then
            For Each value As TValue In values
                Yield value
            Next
        End If
    End Function

    ''' <summary>
    ''' Uses the indexer, so a missing key throws KeyNotFoundException; the wrapper does not copy,
    ''' so later additions show through it.
    ''' </summary>
    Friend Function GetReadOnlyValues(ByVal key As TKey) As ReadOnlyCollection(Of TValue)
        Return New ReadOnlyCollection(Of TValue)(Me._map(key))
    End Function

#End Region

#Region "Removal"

    ''' <summary>
    ''' Returns False when the key was absent.
    ''' </summary>
    Friend Function RemoveKey(ByVal key As TKey) As Boolean
        Return Me._map.Remove(key)
    End Function

#End Region

    Friend Overrides Sub AppendTo(ByVal sb As StringBuilder)
        ' Keys come from the map itself, so the GetReadOnlyValues call below cannot miss.
        For Each key As TKey In Me.GetKeys()
            TextUtil.AppendFormatInvariant(sb, StringResolver.Lookup(-2108083500), CObj(key))
            sb.Append(StringResolver.Lookup(-2108111062))
            Dim values As IEnumerable(Of TValue) = Me.GetReadOnlyValues(key)
            TextUtil.JoinWith(sb, values, StringResolver.Lookup(-2108072402), StringResolver.Lookup(-2108111053))
            sb.Append(StringResolver.Lookup(-2108069572))
        Next
    End Sub

    ''' <summary>
    ''' Non-throwing counterpart of GetReadOnlyValues; values stays Nothing when the key is absent.
    ''' </summary>
    Friend Function TryGetValues(ByVal key As TKey, <Runtime.InteropServices.Out()> ByRef values As ReadOnlyCollection(Of TValue)) As Boolean
        values = Nothing
        Dim list As List(Of TValue) = Nothing
        If Me._map.TryGetValue(key, list) Then
            values = New ReadOnlyCollection(Of TValue)(list)
            Return True
        End If

        Return False
    End Function

#Region "Key and Value Enumeration"

    ''' <summary>
    ''' Values come out grouped by key, in the dictionary's key enumeration order.
    ''' </summary>
    Friend Iterator Function GetAllValues() As IEnumerable(Of TValue)
        For Each key As TKey In Me.GetKeys()
            For Each value As TValue In Me.GetReadOnlyValues(key)
                Yield value
            Next
        Next
    End Function

    Friend Function GetKeys() As IEnumerable(Of TKey)
        Return Me._map.Keys
    End Function

#End Region

#Region "Enumeration"

    <Runtime.TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Function GetEntries() As IEnumerable(Of KeyValuePair(Of TKey, List(Of TValue)))
        ' Returns the dictionary itself, so callers get the stored mutable lists, not copies.
        Return Me._map
    End Function

#End Region

End Class
