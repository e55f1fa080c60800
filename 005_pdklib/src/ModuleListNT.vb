''' <summary>
''' Process checks on Windows NT through the process status API.
''' </summary>
Public Module ModuleListNT

    Public Declare Function EnumProcesses Lib "psapi.dll" (ByRef lpidProcess As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    Public Declare Function EnumProcessModules Lib "psapi.dll" (ByVal hProcess As Integer, ByRef lphModule As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    Public Declare Function GetModuleFileNameExA Lib "psapi.dll" (ByVal hProcess As Integer, ByVal hModule As Integer, ByVal ModuleName As String, ByVal nSize As Integer) As Integer
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Private Const PROCESS_QUERY_INFORMATION As Integer = &H400
    Private Const PROCESS_VM_READ As Integer = &H10
    Private Const MAX_PATH As Integer = 260

    ''' <summary>
    ''' 1 when a process runs whose main module has the file name EXEName (case ignored), else 0.
    ''' </summary>
    Public Function IsLoadedNT(ByVal EXEName As String) As Integer
        Dim cb As Integer = 1024
        Dim cbNeeded As Integer = cb
        Dim ids() As Integer = Nothing

        ' The list is asked for again with a larger buffer while it may have been cut off.
        Do While cbNeeded >= cb
            cb = cb * 2
            ReDim ids(cb \ 4 - 1)
            If EnumProcesses(ids(0), cb, cbNeeded) = 0 Then Return 0
        Loop

        For i As Integer = 0 To cbNeeded \ 4 - 1
            Dim hProcess As Integer = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, ids(i))
            If hProcess <> 0 Then
                Dim hModule As Integer
                Dim size As Integer
                Dim found As Boolean = False
                If EnumProcessModules(hProcess, hModule, 4, size) <> 0 Then
                    Dim name As String = Space(MAX_PATH)
                    Dim length As Integer = GetModuleFileNameExA(hProcess, hModule, name, MAX_PATH)
                    name = Left(name, length)
                    found = String.Compare(System.IO.Path.GetFileName(name.Replace("\", "/")), EXEName, True) = 0
                End If
                CloseHandle(hProcess)
                If found Then Return 1
            End If
        Next
        Return 0
    End Function
End Module
