''' <summary>
''' Owns a background thread, started in New, that transmits the queued list according to MsgTxType.
''' Dispose must be called to stop it.
''' </summary>
Public Class TxMsgClass
    Implements IDisposable

    ''' <summary>
    ''' CYCLIC_INDEPENDANT gives each message its own period. The two DEPENDANT modes send the list
    ''' in order, and the NON_CYCLIC mode stops after the last message.
    ''' </summary>
    Public Enum MsgTxTypeEnum
        NOT_DEFINED = 0
        CYCLIC_INDEPENDANT = 1
        CYCLIC_DEPENDANT = 2
        NON_CYCLIC_DEPENDANT = 3
    End Enum

    ''' <summary>
    ''' deltaTime is in milliseconds. txTimeStamp is the last send time, on the masked TickCount
    ''' scale.
    ''' </summary>
    Public Structure txMessageArrayStruct
        Dim txMsg As LongCanMsgLib.LongCANMsg
        Dim txTimeStamp As Integer
        Dim deltaTime As Integer
    End Structure

    ' **** Class Level Variables ****
    Private MyMsgTxType As MsgTxTypeEnum
    Private txMessageList As New List(Of txMessageArrayStruct)
    Private txListMutex As New Threading.Mutex

    Private txMessageListUpdated As Boolean
    Private txThread As Threading.Thread
    Private threadStop As Boolean

    Public Property MsgTxType() As MsgTxTypeEnum
        Get
            Return MyMsgTxType
        End Get
        Set(ByVal value As MsgTxTypeEnum)
            MyMsgTxType = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the list but keeps the current mode unless the list is empty.
    ''' </summary>
    Public WriteOnly Property TxMsgs() As List(Of txMessageArrayStruct)
        Set(ByVal value As List(Of txMessageArrayStruct))
            txListMutex.WaitOne()
            txMessageList = value
            txMessageListUpdated = True
            If value.Count = 0 Then
                MyMsgTxType = MsgTxTypeEnum.NOT_DEFINED
            End If
            txListMutex.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' The thread works on this same list object, so it later removes entries from the caller's
    ''' list or clears it.
    ''' </summary>
    Public Sub UpdateMessageList(ByRef msgList As List(Of txMessageArrayStruct), ByVal type As MsgTxTypeEnum)
        txListMutex.WaitOne()
        txMessageList = msgList
        txMessageListUpdated = True
        If msgList.Count = 0 Then
            MyMsgTxType = MsgTxTypeEnum.NOT_DEFINED
        Else
            MyMsgTxType = type
        End If
        txListMutex.ReleaseMutex()
    End Sub

    Public Sub New()
        ' Startup the tx thread
        txThread = New Threading.Thread(AddressOf Thread_TxThread)
        txThread.Start()
    End Sub

    Private Sub Thread_TxThread()
        Dim timeStamp As Integer
        Dim transmitTimeOccured As Boolean
        Dim ResetTimeStamp As Integer
        Dim nextMsgTimeStamp As Integer
        Dim i As Integer
        Dim txMsgStruct As txMessageArrayStruct
        Dim maxIndex As Integer
        Dim netInfo As RavenVBJ1939Stack.Network

        netInfo = RavenVBJ1939Stack.NetworkMgt.NetworkInfo(0)
        transmitTimeOccured = True
        nextMsgTimeStamp = 0
        i = 0
        Do
            ' An empty or missing list puts the thread into a 250 ms polling sleep.
            If IsNothing(txMessageList) OrElse txMessageList.Count = 0 Then
                ' Go to sleep preiodically check if the message list to transmit has changed
                System.Threading.Thread.Sleep(250)
            Else
                ' The mask keeps the tick count non-negative after TickCount wraps.
                timeStamp = (Environment.TickCount And Integer.MaxValue)
                If MyMsgTxType = MsgTxTypeEnum.CYCLIC_INDEPENDANT Then
                    ' First time transmit all msgs on list
                    txListMutex.WaitOne()
                    maxIndex = txMessageList.Count - 1
                    i = 0
                    While (i <= maxIndex)
                        ' A deltaTime of 0 makes the message one-shot. It is removed once it is
                        ' sent. The time since the last send is taken modulo the masked scale, so
                        ' it stays right when the tick count wraps.
                        If Not (((timeStamp - txMessageList.Item(i).txTimeStamp) And Integer.MaxValue) < txMessageList.Item(i).deltaTime) Then
                            netInfo = RavenVBJ1939Stack.NetworkMgt.NetworkInfo(txMessageList.Item(i).txMsg.m_Network)
                            txMsgStruct = txMessageList.Item(i)
                            txMsgStruct.txTimeStamp = timeStamp
                            txMessageList.Item(i) = txMsgStruct
                            RavenVBJ1939Stack.NetworkMgt.TxMsgHandler(txMessageList.Item(i).txMsg, Nothing, netInfo, Nothing)
                            If ((txMessageList.Count = 1) And (txMsgStruct.deltaTime = 0)) Then
                                txMessageList.Clear()
                                ' Removing an entry shifts the indices and leaves maxIndex stale,
                                ' so the pass ends here and resumes on the next loop.
                                Exit While
                            ElseIf txMsgStruct.deltaTime = 0 Then
                                txMessageList.RemoveAt(i)
                                Exit While
                            End If
                        End If
                        i = i + 1
                    End While
                    txListMutex.ReleaseMutex()
                ElseIf MyMsgTxType = MsgTxTypeEnum.CYCLIC_DEPENDANT Then
                    ' Check if there is more than just one message to transmit
                    txListMutex.WaitOne()
                    ' A new list restarts the sequence at its first message, due immediately.
                    If txMessageListUpdated AndAlso txMessageList.Count > 0 Then
                        txMessageListUpdated = False
                        i = 0
                        txMsgStruct = txMessageList.Item(i)
                        txMsgStruct.txTimeStamp = timeStamp
                    End If
                    ' txMsgStruct is only a local copy holding the due time of message i. In these
                    ' modes the list entries' time stamps are never written. Due times are on the
                    ' masked scale: a message is due while the time past its due time, modulo that
                    ' scale, is under half of it, so a wrap of the tick count neither stops nor
                    ' hastens the sequence. A list emptied since the check above sends nothing.
                    If txMessageList.Count > 0 AndAlso ((timeStamp - txMsgStruct.txTimeStamp) And Integer.MaxValue) < &H40000000 Then
                        ' Time to transmit this message and increment i 
                        netInfo = RavenVBJ1939Stack.NetworkMgt.NetworkInfo(txMessageList.Item(i).txMsg.m_Network)
                        RavenVBJ1939Stack.NetworkMgt.TxMsgHandler(txMessageList.Item(i).txMsg, Nothing, netInfo, Nothing)
                        ' increment i
                        If i < txMessageList.Count - 1 Then
                            i = i + 1
                        Else
                            i = 0
                        End If
                        ' update time stamp 
                        ResetTimeStamp = txMsgStruct.deltaTime
                        txMsgStruct = txMessageList.Item(i)
                        txMsgStruct.txTimeStamp = CInt((CLng(timeStamp) + ResetTimeStamp) And Integer.MaxValue)
                    End If    ' Else keep waiting for the right time to transmit
                    txListMutex.ReleaseMutex()
                ElseIf MyMsgTxType = MsgTxTypeEnum.NON_CYCLIC_DEPENDANT Then
                    txListMutex.WaitOne()
                    If txMessageListUpdated AndAlso txMessageList.Count > 0 Then
                        txMessageListUpdated = False
                        i = 0
                        txMsgStruct = txMessageList.Item(i)
                        txMsgStruct.txTimeStamp = timeStamp
                    End If
                    If txMessageList.Count > 0 AndAlso ((timeStamp - txMsgStruct.txTimeStamp) And Integer.MaxValue) < &H40000000 Then
                        ' Time to transmit this message and increment i 
                        netInfo = RavenVBJ1939Stack.NetworkMgt.NetworkInfo(txMessageList.Item(i).txMsg.m_Network)
                        RavenVBJ1939Stack.NetworkMgt.TxMsgHandler(txMessageList.Item(i).txMsg, Nothing, netInfo, Nothing)
                        ' increment i
                        If i < txMessageList.Count - 1 Then
                            i = i + 1
                            ' update time stamp
                            ResetTimeStamp = txMsgStruct.deltaTime
                            txMsgStruct = txMessageList.Item(i)
                            txMsgStruct.txTimeStamp = CInt((CLng(timeStamp) + ResetTimeStamp) And Integer.MaxValue)
                        Else
                            i = 0
                            ' The last message's deltaTime is never used. Clearing the list puts
                            ' the thread back into the idle sleep.
                            txMessageList.Clear()
                        End If
                    End If    ' Else keep waiting for the right time to transmit
                    txListMutex.ReleaseMutex()
                End If
                ' Sleep to minimize foreground thread overhead to a minimum
                System.Threading.Thread.Sleep(4)
            End If    ' End of last if/else for handling empty message list
        Loop Until threadStop = True
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The flag is only checked at the end of a pass, so Join can wait up to about 250
                ' ms.
                threadStop = True
                txThread.Join()
                txThread = Nothing
                ' Join comes first so that the mutex is never disposed while the thread might
                ' still hold it.
                txListMutex.Dispose()
            End If
            txMessageList = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
