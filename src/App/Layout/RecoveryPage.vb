' Defines the page's two nested mode enums and CopyRow, the list item that shows one copy source
' by name and current status text. RefreshStatus pulls the status from the row's source and
' compares it with the stored Msg. Setting Msg raises PropertyChanged so a bound list redraws the
' row.
Imports System.ComponentModel

Namespace App.Layout
    Partial Public Class RecoveryPage
        Inherits PageBase

        ' Режим работы с файлами
        Friend Enum ConflictMode
            ' Сохраняются оба
            KeepBoth = 1

            ' Файлы перезаписываются
            Rewrite
            ' Пропускаются существующие файлы
            Skip
        End Enum

        ' Режим перезаписи
        Friend Enum DisplayMode
            ' Файлы перезаписываются без вопросов
            Always

            ' Не перезаписывать сохранённые файлы
            Never
        End Enum

        ' Представление элемента
        Public NotInheritable Class CopyRow
            Implements INotifyPropertyChanged

            ''' <summary>
            ''' The source whose status text this row shows; RefreshStatus reads it on every call,
            ''' so it must be set before the first refresh.
            ''' </summary>
            Friend Source As CopySource

            ' Представление элемента
            Public Sub New(ByVal copySource As CopySource, ByVal name As String)
                FsName = name
                Msg = Msg

                Source = copySource
            End Sub

            ''' <summary>
            ''' Returns True only when the status text actually changed, so a caller polling many
            ''' rows can resize columns only when something differs.
            ''' </summary>
            Friend Function RefreshStatus() As Boolean
                Dim status As String = Source.GetStatusText()

                If Msg <> status Then
                    Msg = status
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Property FsName As String

            ' Поддержка свойств
            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Private msgValue As String

            ' Информация о статусе
            Public Property Msg As String
                Get
                    Return msgValue
                End Get
                Set(ByVal value As String)
                    msgValue = value

                    ' Raised on every assignment, even when the value is the same; RefreshStatus
                    ' avoids redundant notifications by comparing before it assigns.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Msg"))
                End Set
            End Property
        End Class
    End Class
End Namespace
