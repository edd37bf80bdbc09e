''' <summary>
''' Maps a DDI number to its label, units and resolution. The table is Shared: the first constructor
''' call builds it, and every later instance reuses it.
''' </summary>
Public Class DDINameLookup
    ''' <summary>
    ''' Keys are boxed Integers. Hashtable compares them with Equals, so a key added as another
    ''' numeric type, such as a Short, would never match the Integer passed to GetDDIName.
    ''' </summary>
    Private Shared DDITable As Hashtable

    ''' <summary>
    ''' Only the first instance does any work: it fills the Shared table, and any later New finds
    ''' DDITable set and leaves the same entries in place. Nothing here reads or stores instance
    ''' state, so creating an instance is what makes the Shared GetDDIName usable.
    ''' </summary>
    Public Sub New()
        ' One variable is pointed at a fresh object before each Add. The table keeps those
        ' objects, and the variable goes unused once the If block ends.
        Dim tempStruct As DDIDecodeStruct
        ' Build the data if not already done
        If IsNothing(DDITable) Then
            ' DDITable is set before any entry is added. Hashtable.Add throws ArgumentException on
            ' a key that is already present, so adding a number twice would stop the constructor
            ' with a partly filled table. Later constructors would then skip the build, because
            ' DDITable is no longer Nothing.
            DDITable = New Hashtable
            ' DDIDecodeStruct is a class, so each entry needs its own New. Reusing one instance
            ' would make every key share the last label written.
            tempStruct = New DDIDecodeStruct
            ' In keys 1 to 30 each label starts with its role and then names the quantity, so the
            ' five entries of a block differ only in that first word. Setpoints sit where k mod 5
            ' = 1, giving keys 1, 6, 11, 16, 21 and 26.
            tempStruct.label = "Setpoint Volume Per Area Application Rate"
            ' ChrW(179) and ChrW(178) are the superscript three and two characters, so this reads
            ' mm³/m².
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(178)
            ' Within a block every entry repeats the same units and resolution. Changing a
            ' quantity's units or resolution means editing every entry of its block, here keys 1
            ' to 5.
            tempStruct.resolution = 0.01
            ' Keys 1 to 30 come in blocks of five, in the order setpoint, actual, default,
            ' minimum, maximum. For example, key 7 is the actual value of the block that starts at
            ' 6.
            DDITable.Add(1, tempStruct)

            ' Key 2 is the actual rate of the first block. By the five-role order, any key k from
            ' 1 to 30 with k mod 5 = 2 is an actual value, such as 7, 12 or 27.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Volume Per Area Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(178)
            tempStruct.resolution = 0.01
            DDITable.Add(2, tempStruct)

            ' Defaults fall where k mod 5 = 3, so 3, 8, 13, 18, 23 and 28.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Volume Per Area Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(178)
            tempStruct.resolution = 0.01
            DDITable.Add(3, tempStruct)

            ' Key 4 is a minimum. Within 1 to 30, k mod 5 = 4 picks out minimums such as 9 and 24.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Volume Per Area Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(178)
            tempStruct.resolution = 0.01
            DDITable.Add(4, tempStruct)

            ' Maximums fall on the multiples of five from 5 to 30.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Volume Per Area Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(178)
            tempStruct.resolution = 0.01
            DDITable.Add(5, tempStruct)

            ' Keys 6 to 10 hold mass per area in mg/m². By the block rule, key 8 is its default
            ' and key 10 its maximum.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Mass Per Area Application Rate"
            tempStruct.units = "mg/m" + ChrW(178)
            tempStruct.resolution = 1
            DDITable.Add(6, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Mass Per Area Application Rate"
            tempStruct.units = "mg/m" + ChrW(178)
            tempStruct.resolution = 1
            DDITable.Add(7, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Mass Per Area Application Rate"
            tempStruct.units = "mg/m" + ChrW(178)
            tempStruct.resolution = 1
            DDITable.Add(8, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Mass Per Area Application Rate"
            tempStruct.units = "mg/m" + ChrW(178)
            tempStruct.resolution = 1
            DDITable.Add(9, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Mass Per Area Application Rate"
            tempStruct.units = "mg/m" + ChrW(178)
            tempStruct.resolution = 1
            DDITable.Add(10, tempStruct)

            ' Keys 11 to 15 give counts per area, so the units string has no numerator, only /m².
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Count Per Area Application Rate"
            tempStruct.units = "/m" + ChrW(178)
            ' Count per area uses a finer resolution (0.001) than volume per area (0.01) and mass
            ' per area (1).
            tempStruct.resolution = 0.001
            DDITable.Add(11, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Count Per Area Application Rate"
            tempStruct.units = "/m" + ChrW(178)
            tempStruct.resolution = 0.001
            DDITable.Add(12, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Count Per Area Application Rate"
            tempStruct.units = "/m" + ChrW(178)
            tempStruct.resolution = 0.001
            DDITable.Add(13, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Count Per Area Application Rate"
            tempStruct.units = "/m" + ChrW(178)
            tempStruct.resolution = 0.001
            DDITable.Add(14, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Count Per Area Application Rate"
            tempStruct.units = "/m" + ChrW(178)
            tempStruct.resolution = 0.001
            DDITable.Add(15, tempStruct)

            ' Spacing, keys 16 to 20, is a plain length in mm with resolution 1. These are the
            ' same units as working width and the element offsets further down.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Spacing Application Rate"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(16, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Spacing Application Rate"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(17, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Spacing Application Rate"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(18, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Spacing Application Rate"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(19, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Spacing Application Rate"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(20, tempStruct)

            ' Volume per volume, keys 21 to 25, shares the mm³ numerator with keys 1 to 5. It
            ' divides by m³ instead and uses resolution 1 rather than 0.01.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Volume Per Volume Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(179)
            tempStruct.resolution = 1
            DDITable.Add(21, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Volume Per Volume Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(179)
            tempStruct.resolution = 1
            DDITable.Add(22, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Volume Per Volume Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(179)
            tempStruct.resolution = 1
            DDITable.Add(23, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Volume Per Volume Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(179)
            tempStruct.resolution = 1
            DDITable.Add(24, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Volume Per Volume Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/m" + ChrW(179)
            tempStruct.resolution = 1
            DDITable.Add(25, tempStruct)

            ' Keys 26 to 30 are mass per mass in mg/kg. They close the unbroken run of six blocks
            ' from 1 to 30.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Mass Per Mass Application Rate"
            tempStruct.units = "mg/kg"
            tempStruct.resolution = 1
            DDITable.Add(26, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Mass Per Mass Application Rate"
            tempStruct.units = "mg/kg"
            tempStruct.resolution = 1
            DDITable.Add(27, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Mass Per Mass Application Rate"
            tempStruct.units = "mg/kg"
            tempStruct.resolution = 1
            DDITable.Add(28, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Mass Per Mass Application Rate"
            tempStruct.units = "mg/kg"
            tempStruct.resolution = 1
            DDITable.Add(29, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Mass Per Mass Application Rate"
            tempStruct.units = "mg/kg"
            tempStruct.resolution = 1
            DDITable.Add(30, tempStruct)

            ' Volume per time fills keys 36 to 40 in the same five-role order as keys 1 to 30, so
            ' key 36 is its setpoint and key 40 its maximum.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Volume Per Time Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/s"
            tempStruct.resolution = 1
            ' Keys 31 to 35 are not in the table. GetDDIName returns Nothing for them, as for any
            ' other missing number.
            DDITable.Add(36, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Volume Per Time Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/s"
            tempStruct.resolution = 1
            DDITable.Add(37, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Volume Per Time Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/s"
            tempStruct.resolution = 1
            DDITable.Add(38, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Volume Per Time Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/s"
            tempStruct.resolution = 1
            DDITable.Add(39, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Volume Per Time Application Rate"
            tempStruct.units = "mm" + ChrW(179) + "/s"
            tempStruct.resolution = 1
            DDITable.Add(40, tempStruct)

            ' Working width resumes the five-role order at 66. Keys 41 to 65 are absent, so
            ' GetDDIName returns Nothing for them.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Working Width"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(66, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Working Width"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(67, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Default Working Width"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(68, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Minimum Working Width"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(69, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Working Width"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(70, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Volume Content (large)"
            ' The large content entries 71 to 76 have only setpoint, actual and maximum. There are
            ' no default or minimum keys among them.
            tempStruct.units = "mL"
            tempStruct.resolution = 1
            DDITable.Add(71, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Volume Content (large)"
            tempStruct.units = "mL"
            tempStruct.resolution = 1
            DDITable.Add(72, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Volume Content (large)"
            tempStruct.units = "mL"
            tempStruct.resolution = 1
            DDITable.Add(73, tempStruct)

            ' Mass content, in g, follows the three-role pattern of volume content at keys 74 to
            ' 76, so 74 is its setpoint and 76 its maximum. Keys 77 to 79 are not added.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Mass Content (large)"
            tempStruct.units = "g"
            tempStruct.resolution = 1
            DDITable.Add(74, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Mass Content (large)"
            tempStruct.units = "g"
            tempStruct.resolution = 1
            DDITable.Add(75, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Maximum Mass Content (large)"
            tempStruct.units = "g"
            tempStruct.resolution = 1
            DDITable.Add(76, tempStruct)

            ' Totals use whole litres and kilograms at keys 80 and 81. These are larger units than
            ' the mL and g of the content entries 71 to 76.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Application Total Volume"
            tempStruct.units = "L"
            tempStruct.resolution = 1
            DDITable.Add(80, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Application Total Mass"
            tempStruct.units = "kg"
            tempStruct.resolution = 1
            DDITable.Add(81, tempStruct)

            ' Total Area at 116 and Effective Total Distance at 117 follow a gap, since keys 82 to
            ' 115 are absent.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Total Area"
            tempStruct.units = "m" + ChrW(178)
            tempStruct.resolution = 1
            DDITable.Add(116, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Effective Total Distance"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(117, tempStruct)

            ' The three offsets take the consecutive keys 134, 135 and 136 for X, Y and Z, all in
            ' mm with resolution 1.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Device Element Offset X"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(134, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Device Element Offset Y"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(135, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Device Element Offset Z"
            tempStruct.units = "mm"
            tempStruct.resolution = 1
            DDITable.Add(136, tempStruct)

            ' Key 137 is a capacity in mL, the same units as the large volume content entries 71
            ' to 73.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Device Volume Capacity (Large)"
            tempStruct.units = "mL"
            tempStruct.resolution = 1
            DDITable.Add(137, tempStruct)

            ' State entries such as key 141 store units as an empty string rather than Nothing,
            ' with resolution 1. Keys 138 to 140 are absent.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Work State"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(141, tempStruct)

            ' Key 160 sits directly before the condensed entries, so keys 160 to 176 form one run
            ' with no gaps. Keys 142 to 159 are absent.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Section Control State"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(160, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (1-16)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            ' Each of the sixteen condensed work state keys covers sixteen sections: key = 161 +
            ' (first section - 1) / 16. So sections 33-48 give 161 + 2 = 163, and sections 241-256
            ' give 176.
            DDITable.Add(161, tempStruct)

            ' By the formula above, a block starting at section 17 gives 161 + 16 / 16 = 162.
            ' Likewise a first section of 97 gives 161 + 96 / 16 = 167, the entry labelled 97-112.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (17-32)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(162, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (33-48)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(163, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (49-64)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(164, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (65-80)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(165, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (81-96)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(166, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (97-112)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(167, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (113-128)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(168, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (129-144)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(169, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (145-160)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(170, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (161-176)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(171, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (177-192)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(172, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (193-208)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(173, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (209-224)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(174, tempStruct)

            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (225-240)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(175, tempStruct)

            ' Key 176 is the last condensed state. Sixteen keys of sixteen sections each cover
            ' sections 1 to 256 and no more.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Actual Condensed Work State (241-256)"
            tempStruct.units = ""
            tempStruct.resolution = 1
            DDITable.Add(176, tempStruct)

            ' Product pressure in Pa uses resolution 0.1, the only entry with that value. Keys 177
            ' to 192 are absent.
            tempStruct = New DDIDecodeStruct
            tempStruct.label = "Setpoint Product Pressure"
            tempStruct.units = "Pa"
            tempStruct.resolution = 0.1
            ' This is the last entry, and 193 is the highest key in the table.
            DDITable.Add(193, tempStruct)

        End If

    End Sub

    ''' <summary>
    ''' This is Shared but relies on DDITable, which only the constructor fills. If no DDINameLookup
    ''' has been created yet, DDITable is Nothing and ContainsKey throws a NullReferenceException.
    ''' </summary>
    Public Shared Function GetDDIName(ByVal ddi As Integer) As DDIDecodeStruct
        ' An unknown DDI returns Nothing, so callers must check before reading label, units or
        ' resolution.
        Dim result As DDIDecodeStruct = Nothing
        ' ContainsKey boxes ddi as an Integer, so it matches the Integer keys added above. A
        ' number that was never added, such as 0, 33 or 50, fails the test and result stays
        ' Nothing.
        If DDITable.ContainsKey(ddi) Then
            ' The object held in the table is returned, not a copy. A caller that changes its
            ' fields changes the entry for every later lookup.
            result = DDITable(ddi)
        End If
        ' The Object from the Hashtable indexer was converted to DDIDecodeStruct on assignment
        ' above. Every value the constructor adds is a DDIDecodeStruct, so that conversion holds
        ' for any key that was found.
        Return result
    End Function

    ''' <summary>
    ''' Holds one table row. Its fields are public and can be changed, which matters because
    ''' GetDDIName hands out the stored instance.
    ''' </summary>
    Public Class DDIDecodeStruct
        ''' <summary>
        ''' Label text is the only field that tells apart entries sharing units and resolution, such
        ''' as the sixteen condensed work state keys 161 to 176.
        ''' </summary>
        Public label As String
        ''' <summary>
        ''' Units can hold the superscript characters ChrW(178) and ChrW(179), which are outside
        ''' ASCII. They are an empty string for the state keys 141 and 160 to 176.
        ''' </summary>
        Public units As String
        ''' <summary>
        ''' Resolution is a Double, so 0.01 and 0.001 are stored as the nearest binary value, not
        ''' exactly.
        ''' </summary>
        Public resolution As Double

    End Class
End Class
