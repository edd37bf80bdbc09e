Public Class ECUProgrammingDetails
    Private lvItem As ListViewItem
    Private progConfigData As Hashtable
    Private lvPtr As DBListView1.DBListView1

    ''' <summary>
    ''' Subitem i of llvItem is read for column i of llvPtr, so llvItem needs at least as many
    ''' subitems as llvPtr has columns. A Nothing config marks every row light blue with target N/A.
    ''' </summary>
    Public Sub New(ByRef llvItem As ListViewItem, ByVal lProgConfigData As Hashtable, ByRef llvPtr As DBListView1.DBListView1)
        InitializeComponent()
        lvItem = llvItem
        progConfigData = lProgConfigData
        lvPtr = llvPtr
    End Sub

    Private Sub ECUProgrammingDetails_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim lvSubItem As ListViewItem
        Dim lvDataDisplayItems() As String
        Dim columnCnt As Integer = lvPtr.Columns.Count - 1
        Dim i As Integer
        Dim dispStr As String

        For i = 0 To columnCnt
            lvSubItem = New ListViewItem
            lvSubItem.Text = lvPtr.Columns.Item(i).Text
            'Check if there is a match
            If Not IsNothing(progConfigData) Then
                ' A field with no target in the config stays green and shows XXXXXX as its target.
                lvSubItem.BackColor = Color.LightGreen
                If progConfigData.ContainsKey(lvSubItem.Text) Then
                    dispStr = progConfigData(lvSubItem.Text)
                    'The target is contained.  Parse it to its components

                    lvDataDisplayItems = dispStr.Split(","c)
                    lvSubItem.SubItems.Add(progConfigData(lvSubItem.Text))
                    ' The target may list comma-separated alternatives, and one match turns the
                    ' row green. For example, target "7,10-20" with actual 15 is green.
                    lvSubItem.BackColor = Color.Coral 'This will be the error condition until otherwise proven
                    For j As Integer = 0 To lvDataDisplayItems.GetUpperBound(0)
                        'Here is where we have to apply logic for each of the defined fields

                        'ECU P/N
                        If lvPtr.Columns.Item(i).Text = "ECU P/N" And lvItem.SubItems(i).Text.Length > 32 And lvDataDisplayItems(j).Length >= 32 Then
                            'Special case--ecu pn is randomly located.  Need to look only at the first 32 characters
                            Dim lookFor As String = New String(Chr(&HFF), 32)
                            ' For ECU P/N, the row turns green only when the first 32 characters
                            ' of both the actual value and the target are all &HFF.
                            If lvItem.SubItems(i).Text.Substring(0, 32) = lookFor AndAlso lvDataDisplayItems(j).Substring(0, 32) = lookFor Then
                                lvSubItem.BackColor = Color.LightGreen
                            End If
                        Else
                            ' A range is "low-high" and inclusive. Both ends and the actual value
                            ' must be numeric, or the row stays coral.
                            If lvDataDisplayItems(j).Contains("-") Then
                                'We are doing a range check
                                'Only if there are definitely numbers involved on either side of the "-"
                                'Note the unassigned ECU Serial # case will never be a range
                                If IsNumeric(lvDataDisplayItems(j).Split("-"c)(0)) And IsNumeric(lvDataDisplayItems(j).Split("-"c)(1)) And IsNumeric(lvItem.SubItems(i).Text) Then
                                    Dim lowerLimit As ULong = lvDataDisplayItems(j).Split("-"c)(0)
                                    Dim upperLimit As ULong = lvDataDisplayItems(j).Split("-"c)(1)
                                    If CULng(lvItem.SubItems(i).Text) <= upperLimit And CULng(lvItem.SubItems(i).Text) >= lowerLimit Then lvSubItem.BackColor = Color.LightGreen
                                End If
                            Else
                                'We are doing a simple comparison
                                If lvItem.SubItems(i).Text = lvDataDisplayItems(j) Then lvSubItem.BackColor = Color.LightGreen
                            End If
                        End If
                    Next
                Else
                    lvSubItem.SubItems.Add("XXXXXX")
                End If
            Else
                lvSubItem.BackColor = Color.LightBlue
                lvSubItem.SubItems.Add("N/A")
            End If
            lvSubItem.SubItems.Add(lvItem.SubItems(i).Text)
            lvECUProgDetails.Items.Add(lvSubItem)
        Next
        lvECUProgDetails.AutosizeColumnWidthToMaxSize()
        'To fix the width issue
        lvECUProgDetails.Width = 0
        For ii As Integer = 0 To lvECUProgDetails.Columns.Count - 1
            lvECUProgDetails.Width += lvECUProgDetails.Columns(ii).Width
        Next
        Me.Width = lvECUProgDetails.Width + 32
    End Sub
End Class
