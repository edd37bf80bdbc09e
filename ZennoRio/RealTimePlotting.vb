' Drives live plots in a MATLAB automation server. The constructor starts MATLAB over COM and, if
' that works, starts a background thread that pushes each occupied figure's buffered samples into
' the MATLAB workspace about once a second and refreshes the plots. AddSignalToRTPlotter places
' named signals on up to ten figure slots, and AddDataToRTP appends samples to a signal's buffer
' in signalTable. SetRTViewerItem opens or closes a single-signal figure tracked in RTDataViewer.
' The thread holds matlabDisplayMutex for each pass, and the writers take it around their table
' updates. When MATLAB could not be created, every public method returns 0 or does nothing.
Imports System.Threading

Public Class RealTimePlotting

    Private matlabDisplayMutex As New System.Threading.Mutex
    ''' <summary>
    ''' Maps a signal name to the RTDataStruct of the figure that SetRTViewerItem opened for it.
    ''' </summary>
    Public RTDataViewer As New Hashtable

    Dim matlab As Object
    Dim matlabThread As System.Threading.Thread
    ''' <summary>
    ''' One flag per figure number used by SetRTViewerItem, where 1 means taken and 0 means free;
    ''' the index is the figure number minus one.
    ''' </summary>
    Dim figNumArray(20) As Integer

    Private Const MAX_NUM_FIGS As Integer = 10

    Public Structure FIG_SIGNAL_DATA
        Dim signalName As String
        Dim color As String
    End Structure
    Public Structure FIG_TABLE_STRUCT
        ''' <summary>
        ''' True while the slot holds no signal; the display thread skips open slots.
        ''' </summary>
        Dim open As Boolean
        Dim signalData() As FIG_SIGNAL_DATA
    End Structure

    Public Structure RTDataStruct
        Dim figNum As Integer
        Dim data() As Double
        Dim time() As Double
        Dim dataStart As Integer
        Dim dataEnd As Integer
        Dim newData As Boolean
    End Structure

    ''' <summary>
    ''' Indexed by figure number minus one, so slot 0 is MATLAB figure 1 with handle h1.
    ''' </summary>
    Private figTable() As FIG_TABLE_STRUCT
    Private signalTable As Hashtable
    ''' <summary>
    ''' Buffer of one plotted signal; dataEnd is the index of the next free slot, so it also counts
    ''' the stored samples.
    ''' </summary>
    Public Structure RTPDataStruct
        Dim time() As Long
        Dim data() As Double
        Dim dataStart As Integer
        Dim dataEnd As Integer
        Dim label As String
    End Structure

    Private Sub Thread_MatLabThread()
        Dim data() As Double
        Dim newData As RTPDataStruct
        newData = New RTPDataStruct

        Do

            ' Held for the whole pass so that no writer can change a figure's signal list or
            ' buffers halfway through.
            matlabDisplayMutex.WaitOne()


            For figNum As Integer = 0 To (MAX_NUM_FIGS - 1)

                If figTable(figNum).open = True Then
                    GoTo NextIteration
                End If

                For signalCnt As Integer = 0 To (figTable(figNum).signalData.Length - 1)

                    newData = DirectCast(signalTable(figTable(figNum).signalData(signalCnt).signalName), RTPDataStruct)

                    ' dataStart is only ever set to 1 here, so this holds whenever the buffer has
                    ' at least one sample.
                    If newData.dataEnd >= newData.dataStart Then
                        ' With dataEnd 5 the array gets 4 elements, copied from buffer indices 0
                        ' to 3; with dataEnd 1 it is empty.
                        ReDim data(newData.dataEnd - 2)
                        Array.ConstrainedCopy(newData.data, 0, data, 0, newData.dataEnd - 1)

                        ' The name matches the YDataSource given when the signal was plotted, with
                        ' spaces removed, so refreshdata picks up the new values.
                        matlab.PutWorkspaceData("dat" & figTable(figNum).signalData(signalCnt).signalName.Replace(" ", ""), "base", data)
                        matlab.PutWorkspaceData("dat" & figTable(figNum).signalData(signalCnt).signalName.Replace(" ", ""), "base", data)

                        ' The handle h<n> was created in MATLAB when the figure's first signal was
                        ' plotted.
                        matlab.Execute("refreshdata(h" & (figNum + 1) & ",'caller')")
                        matlab.Execute("drawnow;")

                    End If

                Next signalCnt
NextIteration:
            Next figNum

            ' The mutex is released before the sleep so writers can get in. The loop has no exit
            ' of its own; CloseObj ends it by aborting the thread.
            matlabDisplayMutex.ReleaseMutex()
            Thread.Sleep(1000)
            System.Windows.Forms.Application.DoEvents()

        Loop
    End Sub

    Public Sub CloseObj()
        'kill the Matlab application (only do this when exiting lorvaLin or clicking "Disable All")
        If Not matlab Is Nothing Then
            matlab.Quit()
            matlabThread.Abort()
        End If

    End Sub    

    Public Sub New()
        Try ' See if there is a Matlab application.
            ' Late-bound COM creation; if it fails, matlab stays Nothing and no table or thread is
            ' set up.
            matlab = CreateObject("Matlab.Application")
            matlab.Visible = 0
        Catch e As Exception
        End Try
        If Not matlab Is Nothing Then

            ReDim figTable(MAX_NUM_FIGS - 1)

            For figCnt As Integer = 0 To (MAX_NUM_FIGS - 1)
                ' Every figure slot starts free.
                figTable(figCnt).open = True

            Next figCnt

            signalTable = New Hashtable

            matlabThread = New System.Threading.Thread(AddressOf Thread_MatLabThread)
            matlabThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Returns the 1-based figure number. figNum 0 asks for the first open slot, and any other
    ''' value is taken as 1-based. Because figNum is ByRef, the caller's variable ends up holding
    ''' the 0-based index; passing 3, for example, leaves 2 and returns 3.
    ''' </summary>
    Public Function AddSignalToRTPlotter(ByRef name As String, ByRef initTime As Long, ByRef initVal As Double, ByRef figNum As Integer, ByRef color As String, ByRef dataLabel As String) As Integer
        If matlab Is Nothing Then
            Return 0
        End If

        If signalTable.Contains(name) Then

            ' For a name already present, nothing changes and the result is the passed figNum plus
            ' one.
            GoTo AddSignalToRTPlotter_RET

        Else
            Dim newData As RTPDataStruct
            newData.dataStart = 1
            newData.dataEnd = 1
            newData.label = dataLabel
            ' ReDim to 65536 gives 65537 elements, indices 0 to 65536.
            ReDim newData.time(65536)
            ReDim newData.data(65536)
            newData.time(0) = initTime
            newData.data(0) = initVal

            signalTable.Add(name, newData)


            If figNum = 0 Then
                ' If no slot is open, figNum stays 0, and the signal is appended to figure 1 by
                ' the branch below.
                For figCnt As Integer = 0 To (MAX_NUM_FIGS - 1)
                    If figTable(figCnt).open = True Then
                        figNum = figCnt
                        Exit For
                    End If
                Next figCnt
            Else
                figNum = figNum - 1
            End If


            Dim execStr As String
            Dim timeStr As String

            If figTable(figNum).open Then


                ' Held so the thread never sees the slot taken before its signal list exists.
                matlabDisplayMutex.WaitOne()
                figTable(figNum).open = False

                ReDim figTable(figNum).signalData(0)
                figTable(figNum).signalData(0).signalName = name
                figTable(figNum).signalData(0).color = color
                matlabDisplayMutex.ReleaseMutex()
                execStr = "dat" & name.Replace(" ", "")

                matlab.PutWorkspaceData(execStr, "base", initVal)

                timeStr = "time" & name.Replace(" ", "")

                matlab.PutWorkspaceData(timeStr, "base", initTime)


                ' For the name "Motor Temp" in slot 2, this runs "h3 =
                ' figure(3);clf;plot(datMotorTemp,...)", and hold on lets later signals share the
                ' figure.
                execStr = "h" & figNum + 1 & " = figure(" & figNum + 1 & ");clf;plot(" & execStr & ",'" & color & "','YDataSource','" & execStr & "');hold on;grid on;title('" & name & "');legend('" & name & " (" & dataLabel & ")');"
                matlab.execute(execStr)


            Else

                ' Occupied slot: the new signal is appended to the figure's list and plotted on
                ' the same figure, and the legend is rebuilt for all of its signals.
                figTable(figNum).open = False

                matlabDisplayMutex.WaitOne()


                Dim upperBound As Integer
                Dim sigCnt As Integer

                upperBound = figTable(figNum).signalData.Length
                ReDim Preserve figTable(figNum).signalData(upperBound)
                figTable(figNum).signalData(upperBound).signalName = name
                figTable(figNum).signalData(upperBound).color = color

                execStr = "dat" & name.Replace(" ", "")

                matlab.PutWorkspaceData(execStr, "base", initVal)


                timeStr = "time" & name.Replace(" ", "")

                matlab.PutWorkspaceData(timeStr, "base", initTime)

                execStr = "figure(" & figNum + 1 & ");plot(" & execStr & ",'" & color & "','YDataSource','" & execStr & "');"
                execStr = execStr & "legend('"

                ' Each pass appends "Name (label)','", so two signals give "legend('A (x)','B
                ' (y)','"; the two trailing characters are then removed before ");" is added.
                For sigCnt = 0 To upperBound
                    execStr = execStr + (figTable(figNum).signalData(sigCnt).signalName + " (" + signalTable.Item(figTable(figNum).signalData(sigCnt).signalName).label + ")','")
                Next

                execStr = execStr.Remove(execStr.Length - 2, 2)
                execStr = execStr + ");title('Plot " & figNum + 1 & "');"
                matlab.execute(execStr)


                ' The earlier signals restart from their latest sample, so every signal on the
                ' figure plots from index 0 together with the new one.
                For sigCnt = 0 To (upperBound - 1)

                    newData = DirectCast(signalTable(figTable(figNum).signalData(sigCnt).signalName), RTPDataStruct)
                    newData.data(0) = newData.data(newData.dataEnd - 1)
                    newData.dataEnd = 1
                    signalTable(figTable(figNum).signalData(sigCnt).signalName) = newData
                Next sigCnt

                matlabDisplayMutex.ReleaseMutex()

            End If
        End If
AddSignalToRTPlotter_RET:
        Return figNum + 1
    End Function



    ''' <summary>
    ''' state False closes and forgets an existing viewer figure, and state True opens one for a new
    ''' name. The result is the 1-based figure number on opening and 0 otherwise.
    ''' </summary>
    Public Function SetRTViewerItem(ByVal signalName As String, ByVal state As Boolean, ByVal dataValue As Double, ByVal figNum As Integer) As Integer
        If matlab Is Nothing Then
            SetRTViewerItem = 0
            Exit Function
        End If

        If RTDataViewer.ContainsKey(signalName) And state = False Then

            Dim newData As RTDataStruct
            newData = DirectCast(RTDataViewer.Item(signalName), RTDataStruct)
            ' Frees the slot so the next automatic pick can reuse that figure number.
            figNumArray(newData.figNum - 1) = 0
            matlab.execute("close(h" & newData.figNum & ");")
            RTDataViewer.Remove(signalName)
        ElseIf (state = True) And (RTDataViewer.Contains(signalName)) = False Then
            Dim plotColor As String
            Dim execStr As String
            If figNum = 0 Then
                Dim figCnt As Integer
                ' Takes the first free flag from 0 to 19; once all 20 are taken, figCnt reaches 20
                ' and the message ends the call.
                For figCnt = 0 To 20
                    If figCnt > 19 Then
                        MsgBox("You can only plot 19 items at a time.")
                        SetRTViewerItem = 0
                        Exit Function
                    End If
                    If figNumArray(figCnt) = 0 Then
                        figNumArray(figCnt) = 1
                        figNum = figCnt
                        Exit For
                    End If

                Next figCnt
            Else
                ' A caller-given figNum is used as a 0-based index, so 5 gives figure 6, and it is
                ' not marked in figNumArray.
                If figNum > 20 Then
                    MsgBox("The figure number must be less than 20.")
                    SetRTViewerItem = 0
                    Exit Function
                End If

            End If

            Dim newData As RTDataStruct

            newData.dataStart = 1
            newData.dataEnd = 1
            newData.figNum = figNum + 1
            ReDim newData.data(65536)
            ReDim newData.time(65536)
            newData.data(0) = dataValue

            ' The first checked color menu item wins, and blue is used when none is checked.
            If MainForm.BlueToolStripMenuItem.Checked Then
                plotColor = "b"
            ElseIf MainForm.RedToolStripMenuItem.Checked Then
                plotColor = "r"
            ElseIf MainForm.GreenToolStripMenuItem.Checked Then
                plotColor = "g"
            ElseIf MainForm.CyanToolStripMenuItem.Checked Then
                plotColor = "c"
            ElseIf MainForm.YellowToolStripMenuItem.Checked Then
                plotColor = "y"
            ElseIf MainForm.BlackToolStripMenuItem.Checked Then
                plotColor = "k"
            Else
                plotColor = "b"
            End If

            ' The workspace variable is named by figure number, for example dat3, not by signal.
            execStr = "dat" & newData.figNum
            matlab.PutWorkspaceData(execStr, "base", dataValue)

            matlabDisplayMutex.WaitOne()
            RTDataViewer.Add(signalName, newData)
            matlabDisplayMutex.ReleaseMutex()

            execStr = "h" & newData.figNum & " = figure(" & newData.figNum & ");clf;plot(" & execStr & ",'" & plotColor & "','YDataSource','" & execStr & "');hold on;grid on;title('" & signalName & "');"
            matlab.execute(execStr)
            SetRTViewerItem = figNum + 1

        End If

    End Function

    ''' <summary>
    ''' Appends one sample and its time to the named signal's buffer. With 65537 elements, when
    ''' dataEnd reaches 65537 the sample at index 65536 moves to index 0 and the new one is stored
    ''' at index 1.
    ''' </summary>
    Public Sub AddDataToRTP(ByVal newData As Double, ByVal newTime As Long, ByRef key As Object)

        If (Not IsNothing(matlab)) And (Not IsNothing(signalTable)) Then
            If signalTable.ContainsKey(key) Then
                Dim tempStructure As RTPDataStruct = DirectCast(signalTable(key), RTPDataStruct)
                ' A full buffer restarts with its latest sample at index 0, as adding a signal does.
                If tempStructure.dataEnd = tempStructure.data.Length Then
                    tempStructure.data(0) = tempStructure.data(tempStructure.dataEnd - 1)
                    tempStructure.dataEnd = 1
                End If
                tempStructure.data(tempStructure.dataEnd) = newData
                tempStructure.time(tempStructure.dataEnd) = newTime
                tempStructure.dataEnd += 1
                ' The structure is a value copy, so it must be written back into the table for the
                ' display thread to see the new sample.
                matlabDisplayMutex.WaitOne()

                'update the signalTable with the new structure
                signalTable(key) = tempStructure
                matlabDisplayMutex.ReleaseMutex()
            End If

        End If
    End Sub

End Class
