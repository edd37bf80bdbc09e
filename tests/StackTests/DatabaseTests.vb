Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Public Class DatabaseTests

    ''' <summary>
    ''' The CallerFilePath attribute makes the compiler pass this source file's own path when the
    ''' argument is left out, so the folder found does not depend on where the test assembly runs.
    ''' </summary>
    Private Shared Function SourceDir(<CallerFilePath> Optional path As String = "") As String
        Return IO.Path.GetDirectoryName(path)
    End Function

    ''' <summary>
    ''' Resolved from the test source folder, two levels up and then into ZennoRio.
    ''' </summary>
    Private Shared ReadOnly ExampleFile As String = IO.Path.Combine(SourceDir(), "..", "..", "ZennoRio", "Database Example.csv")

    ' Loads a database as the program's menu does, answering the message boxes it shows; returns their count.
    Private Shared Function LoadAnswering(ByVal fileName As String) As Integer
        Dim shown As Integer = 0
        ' A Windows Forms timer ticks through this thread's message loop, so it keeps firing while
        ' LoadDatabaseFile waits in a modal message box. Each tick clicks the accept button of
        ' every open form that has one, and counts each click.
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick,
                Sub()
                    ' The forms are copied to a list first, because clicking closes a form and
                    ' changes OpenForms during the loop.
                    For Each f In Application.OpenForms.Cast(Of Form).ToList()
                        If f.AcceptButton IsNot Nothing Then
                            shown += 1
                            f.AcceptButton.PerformClick()
                        End If
                    Next
                End Sub
            answerer.Start()
            CANDef.LoadDatabaseFile(fileName)
        End Using
        Return shown
    End Function

    ''' <summary>
    ''' The fixed time of 2.5 s lets the tests check that the time reaches every parsed signal.
    ''' </summary>
    Private Shared Function Frame(ByVal id As Integer, ParamArray data() As Byte) As LongCANMsg
        Return New LongCANMsg(data.Length, data) With {.m_dwID = id, .m_dblTime = 2.5}
    End Function

    Private Shared Function Parse(ByVal msg As LongCANMsg) As List(Of CANParse.ParsedSignalStruct)
        Dim signals As New List(Of CANParse.ParsedSignalStruct)
        CANDef.msgDef.ParseCANMessage(signals, msg)
        Return signals
    End Function

    ''' <summary>
    ''' Single fails if the name is missing or appears more than once.
    ''' </summary>
    Private Shared Function Signal(ByVal signals As List(Of CANParse.ParsedSignalStruct), ByVal name As String) As CANParse.ParsedSignalStruct
        Return signals.Single(Function(s) s.signalName = name)
    End Function

    <Fact>
    Public Sub ExampleDatabaseLoadsAndParsesEEC1()
        Assert.Equal(0, LoadAnswering(ExampleFile))
        Assert.Empty(CANDef.LoadErrors)
        ' ID 0x0CF00417 is PGN F004 (EEC1) from source 0x17. Bytes 2 and 3 give 150 − 125 = 25 %
        ' and 160 − 125 = 35 %. Bytes 4–5 read little-endian are 0x4E20 = 20000, and 20000 × 0.125
        ' gives 2500 rpm.
        Dim eec1 = Frame(&HCF00417, &HF3, 150, 160, &H20, &H4E, 0, &HFF, &HFF)
        Assert.Equal("EEC1", CANDef.msgDef.GetPGNNameFromDB(eec1))
        ' PGN FF00 has no row in the example database, so no name is found.
        Assert.Equal("", CANDef.msgDef.GetPGNNameFromDB(Frame(&H18FF0017, 0)))

        Dim signals = Parse(eec1)
        Assert.Equal({"Engine Torque Mode", "Driver's Demand Engine - Percent Torque", "Actual Engine - Percent Torque", "Engine Speed", "Source Address of Controlling Device for Engine Control"},
                     signals.Select(Function(s) s.signalName))
        ' The PGN field is the PGN in hex, then a dot, then the source address in hex.
        Assert.All(signals, Sub(s) Assert.Equal("F004.17", s.PGN))
        Assert.All(signals, Sub(s) Assert.Equal(2.5, s.time))
        Assert.Equal(25.0, signals(1).value)
        Assert.Equal("%", signals(1).units)
        Assert.Equal(35.0, signals(2).value)
        Assert.Equal(2500.0, signals(3).value)
        Assert.Equal("rpm", signals(3).units)
        ' An unknown PGN yields an empty list rather than an error.
        Assert.Empty(Parse(Frame(&H18FF0017, 1, 2, 3, 4, 5, 6, 7, 8)))
        ' DM1 SPN 0x7FF05 (bits 6-8 of byte 5 hold its top three bits).
        Dim dm1 = Parse(Frame(&H18FECA00, &H40, &HFF, &H5, &HFF, &HE3, 1, &HFF, &HFF))
        ' Bytes 3–4 (0x05, 0xFF) read little-endian give 0xFF05. Byte 5, 0xE3 = 1110 0011, gives 7
        ' in its top three bits and FMI 3 in its low five bits.
        Assert.Equal(&HFF05, Signal(dm1, "DTC 1 SPN (low 16 bits)").value)
        Assert.Equal(7.0, Signal(dm1, "DTC 1 SPN (high 3 bits)").value)
        Assert.Equal(3.0, Signal(dm1, "DTC 1 FMI").value)
    End Sub

    <Fact>
    Public Sub EnumeratedValuesGetTheirText()
        LoadAnswering(ExampleFile)
        ' Byte 0, 0xF3, holds 3 in its low four bits, which is the mode with the text "PTO
        ' governor". Byte 1, 125, is 0 %, and that signal has no enumeration text.
        Dim eec1 = Parse(Frame(&HCF00400, &HF3, 125, 125, 0, 0, 0, &HFF, &HFF))
        Assert.Equal(3.0, eec1(0).value)
        Assert.Equal("PTO governor", eec1(0).valueEnum)
        Assert.Equal("", eec1(1).valueEnum)
        ' Byte 0 is 0x4C = 01 00 11 00, which gives the two-bit lamp states from the MIL down to
        ' the protect lamp: 1 is On, 0 is Off and 3 is Not available.
        Dim dm1 = Parse(Frame(&H18FECA00, &H4C, &HFF, 0, 0, 0, 0, &HFF, &HFF))
        Assert.Equal("On", Signal(dm1, "Malfunction Indicator Lamp Status").valueEnum)
        Assert.Equal("Off", Signal(dm1, "Red Stop Lamp Status").valueEnum)
        Assert.Equal("Not available", Signal(dm1, "Amber Warning Lamp Status").valueEnum)
        ' The color comes from the database row of the first parsed signal.
        Assert.Equal(Drawing.Color.LightYellow, dm1(0).color)
    End Sub

    <Fact>
    Public Sub MalformedRowIsReportedAndTheRestLoads()
        ' GetTempFileName creates an empty file, and the Finally block deletes it even when an
        ' assertion fails.
        Dim file = IO.Path.GetTempFileName()
        Try
            ' Row 3 has a non-numeric length, and row 4 writes its PGN as FF10h. A second header
            ' then starts a DTC description table, whose quoted last field holds a comma.
            IO.File.WriteAllLines(file, {
                "PGN,Message Name,Signal Name,Start Byte,Start Bit,Length,Byte Order,Scale,Offset,Units,Enumeration,Input ID,Color",
                "0xFF10,Prop B 10,Rate,1,1,16,Intel,0.1,0,L/ha,,0x1234,",
                "0xFF10,Prop B 10,Broken,1,1,sixteen,Intel,1,0,,,,",
                "FF10h,Prop B 10,Pressure,5,1,16,Motorola,1,0,kPa,,,",
                "ECU,SPN,FMI,Description",
                "144,""520192"",""4"",""Rate sensor, no signal"""})
            ' The bad row raises one message box, which LoadAnswering accepts, and loading goes on
            ' with the remaining rows.
            Assert.Equal(1, LoadAnswering(file))
            Assert.Single(CANDef.LoadErrors)
            Assert.Contains("Line 3", CANDef.LoadErrors(0))
            Assert.Contains("Length", CANDef.LoadErrors(0))

            ' Source 0x90 is 144, the ECU of the description row. Rate reads bytes 1–2 as Intel:
            ' 0x04D2 = 1234, and 1234 × 0.1 = 123.4. Pressure reads bytes 5–6 as Motorola: 0x012C
            ' = 300.
            Dim signals = Parse(Frame(&H18FF1090, &HD2, &H4, 0, &H1, &H2C, 0, 0, 0))
            Assert.Equal({"Rate", "Pressure"}, signals.Select(Function(s) s.signalName))
            Assert.Equal(123.4, signals(0).value, 6)
            Assert.Equal(300.0, signals(1).value)
            Assert.Equal(&H1234, CANDef.msgDef.GetSignalInputIDField("Rate"))
            ' A row without an Input ID gets an ID no lower than 0x100000.
            Assert.True(CANDef.msgDef.GetSignalInputIDField("Pressure") >= &H100000)
            ' The key joins ECU, SPN and FMI with dots. The quotes are stripped and the inner
            ' comma is kept.
            Assert.Equal("Rate sensor, no signal", CANDef.msgDef.dtcDescriptionTable("144.520192.4"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
