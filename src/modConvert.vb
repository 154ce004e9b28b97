''' <summary>
''' Conversions the form's serial routines use on the hex text of a reply.
''' </summary>
Module modConvert

    ''' <summary>
    ''' Hex digits as text to their number: "FF" gives 255, "0A" 10 and "E8" 232. Empty text, as
    ''' ReadFWVersion passes when no reply came, gives 0.
    ''' </summary>
    Public Function Hex2Dec(ByVal HexString As String) As Integer
        Return CInt(Val("&H" & HexString))
    End Function

End Module

''' <summary>
''' Scan direction of the display as ScanDirection holds it: 0, the direction SetupProduct sets
''' and btnFlip_Click toggles away from.
''' </summary>
Public Enum ProbeScanDirection
    OddRowFirst = 0
End Enum
