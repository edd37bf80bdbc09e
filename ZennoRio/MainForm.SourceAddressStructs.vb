' Declares two value types nested in MainForm, each pairing a Long counter with CAN data: one
' holds a single long message, the other a Hashtable.
Imports System
Imports System.Math
Imports System.IO.Ports
Imports Microsoft.VisualBasic
Imports System.Collections
Imports LongCanMsgLib
Imports TestSelectionGUI  'Test selection GUI class
Imports CANInterfaceLib
Imports System.Security.Cryptography
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Structure pgnDataObject
        Dim count As Long
        Dim msg As LongCANMsg

    End Structure

    Structure sourceAddressMessageStruct
        Dim count As Long
        Dim expandData As Boolean
        ''' <summary>
        ''' Starts as Nothing until assigned, and copies of the structure share one table.
        ''' </summary>
        Dim pgnDataTable As Hashtable
    End Structure
End Class
