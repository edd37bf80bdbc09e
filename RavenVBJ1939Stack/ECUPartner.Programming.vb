''' <summary>Reprogramming of this ECU, and the maker's proprietary information about it.</summary>
Partial Public Class ECUPartner

    ''' <summary>Progress of ReprogramECU: status text, lines written of all lines, and the phase.</summary>
    Public Shared Event ProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As ECUProgrammingClass.BLState)

    ''' <summary>
    ''' The maker's product ID and PCB assembly data come in proprietary answers whose format the
    ''' program does not show, so they stay empty.
    ''' </summary>
    Public ReadOnly Property PID As String = ""
    Public ReadOnly Property GetPCBAssemblyNum As String = ""
    Public ReadOnly Property GetPCBAssemblyRev As String = ""

    ''' <summary>
    ''' Starts programming this ECU from the image in the background. False when an ECU is
    ''' already being programmed.
    ''' </summary>
    Public Function ReprogramECU(ByVal hex As HexFileInfoClass) As Boolean
        If hex Is Nothing OrElse Not ECUProgrammingClass.TryBegin() Then Return False
        Dim prog As New ECUProgrammingClass(Me, hex, AddressOf ReportProgramming)
        prog.Start()
        Return True
    End Function

    Private Shared Sub ReportProgramming(ByVal prog As ECUProgrammingClass, ByVal text As String, ByVal state As ECUProgrammingClass.BLState)
        RaiseEvent ProgrammingStatus(text, prog.linesDone, prog.linesTotal, state)
        If state = ECUProgrammingClass.BLState.Complete OrElse state = ECUProgrammingClass.BLState.Failed Then
            ECUProgrammingClass.EndProgramming(state = ECUProgrammingClass.BLState.Complete)
        End If
    End Sub

    Friend Sub NotifyStatusChanged()
        RaiseEvent UpdateECUStatus()
    End Sub

    Public Sub SendPropRequests()
        ' The maker's information request commands are unknown; nothing is sent.
    End Sub
End Class
