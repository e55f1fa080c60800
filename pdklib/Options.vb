''' <summary>
''' The host's options, held in Module1.Opt.
''' </summary>
Public Structure Options
    Dim Logging As Integer
    Dim HostLogging As Integer
    Dim LogDir As String
    Dim BasicLog As Boolean
    Dim BasicLogFile As String
    Dim InitTest As Integer
    Dim CmdTimeout As Integer
    Dim PLStorage As String
    Dim UseTrusted As Boolean
    ' The sa password SQLConnect tries after the given logins; without one that attempt is skipped.
    Dim SAPassword As String
End Structure
