''' <summary>
''' Mutable record visible only within its assembly, with no behaviour of its own: its three text
''' fields start empty, and its spread, heading, slope, range, strobe and beacon values start at
''' zero.
''' </summary>
Friend Class Light_AP
    Friend Guid As String = ""
    Friend Title As String = ""
    Friend Type As String = ""

    Friend Spread_H As Integer = 0
    Friend Spread_V As Integer = 0
    Friend Heading As Single = 0
    Friend Slope As Single = 0
    Friend Range As Integer = 0
    Friend Strobe_Flashes As Integer = 0
    Friend Strobe_Sequence As Integer = 0
    Friend Strobe_Seed As Integer = 0
    Friend Beacon_Period As Integer = 0
    Friend Beacon_On_Sec As Integer = 0


End Class
