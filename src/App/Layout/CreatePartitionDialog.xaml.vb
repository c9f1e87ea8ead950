' Dialog that reads a start and a size for a new partition on TargetDisk, each given as an amount
' plus a unit picked in a combo box. OkButton_Click parses and checks both values against the
' disk's __ncc9455265794ed9593718df4 value, builds a PartitionDraft, passes it to
' PartitionLayout.fpl and then DiskCatalog.crl, and appends it to the disk's Partitions. Both
' buttons set DialogResult before closing.
Imports System.Windows
Imports System.Windows.Controls

Namespace App.Layout
    Partial Public NotInheritable Class CreatePartitionDialog
        Inherits Window

        ''' <summary>
        ''' Must be assigned before the window loads, since Window_Loaded and OkButton_Click both
        ''' read it.
        ''' </summary>
        Public TargetDisk As Disk

        Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
            SecondUnitCombo.UpdateLayout()
            FirstUnitCombo.UpdateLayout()
            SecondUnitCombo.SelectedIndex = 0
            FirstUnitCombo.SelectedIndex = 0
            FirstAmountBox.Text = Strings.ahm(1821473946)
            SecondAmountBox.Text = (TargetDisk.__ncc9455265794ed9593718df4() \ 512).ToString
        End Sub

        Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()
        End Sub

        Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim newPartition As PartitionDraft
            Dim startUnit, start, size, sizeUnit As Long

            Try
                ' Each unit item's Tag holds a multiplier, and a Tag of 0 means the amount is a
                ' percentage of the disk value, so 25 on a disk value of 1000 gives Floor(0.25 *
                ' 1000) = 250.
                startUnit = Long.Parse(CType(FirstUnitCombo.SelectedItem, ComboBoxItem).Tag.ToString)
                If startUnit = 0 Then
                    start = CLng(Math.Floor(Double.Parse(FirstAmountBox.Text.Trim) / 100.0# * TargetDisk.__ncc9455265794ed9593718df4())) 'percentage
                Else
                    start = Long.Parse(FirstAmountBox.Text.Trim) * startUnit
                End If
            Catch ex As Exception
                ' Any failure here, such as unparsable text, no selected item or a Long overflow,
                ' shows an error box and leaves the dialog open for correction.
                MessageBox.Show(Strings.ahm(1821474018) + Environment.NewLine + Strings.ahm(1821474003) + Environment.NewLine + ex.Message, Strings.ahm(1821473844), MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
            Try
                sizeUnit = Long.Parse(CType(SecondUnitCombo.SelectedItem, ComboBoxItem).Tag.ToString)
                If sizeUnit = 0 Then
                    size = CLng(Math.Floor(Double.Parse(SecondAmountBox.Text.Trim) / 100.0# * TargetDisk.__ncc9455265794ed9593718df4())) 'percentage
                Else
                    size = Long.Parse(SecondAmountBox.Text.Trim) * sizeUnit
                End If
            Catch ex As Exception
                MessageBox.Show(Strings.ahm(1821473810) + Environment.NewLine + Strings.ahm(1821474003) + Environment.NewLine + ex.Message, Strings.ahm(1821473844), MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try

            If size <= 512 Then
                MessageBox.Show(Strings.ahm(1821473860), Strings.ahm(1821473844), MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The whole range must fit within the disk value: start 800 with size 300 on a disk
            ' value of 1000 ends at 1100 and is refused.
            If start < 0 OrElse start + size > TargetDisk.__ncc9455265794ed9593718df4() Then
                MessageBox.Show(Strings.ahm(1821473887), Strings.ahm(1821473844), MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            newPartition = New PartitionDraft
            newPartition.Members.Add(TargetDisk)
            newPartition.iih = start
            newPartition.iii = size
            Call PartitionLayout.fpl(newPartition)
            Call DiskCatalog.crl(newPartition)
            TargetDisk.Partitions.Add(CType(newPartition, Partition))
            Me.DialogResult = True
            Me.Close()
        End Sub

    End Class
End Namespace
