Imports System.Runtime.InteropServices

Namespace Security.WinTrust

    ''' <summary>
    ''' Authenticode check of a signed file through WinVerifyTrust (wintrust.dll).
    ''' </summary>
    Public Class WinTrust

        ''' <summary>
        ''' The sequential layout passes the fields in declaration order. That order must match the
        ''' native structure.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Class WINTRUST_FILE_INFO
            ''' <summary>
            ''' The field is set to this type's marshalled size.
            ''' </summary>
            Public cbStruct As Integer = Marshal.SizeOf(GetType(WINTRUST_FILE_INFO))
            Public pcwszFilePath As String
            Public hFile As IntPtr = IntPtr.Zero
            Public pgKnownSubject As IntPtr = IntPtr.Zero
        End Class

        ''' <summary>
        ''' Declared as a class, so WinVerifyTrust receives a pointer to the marshalled copy.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Class WINTRUST_DATA
            Public cbStruct As Integer = Marshal.SizeOf(GetType(WINTRUST_DATA))
            Public pPolicyCallbackData As IntPtr = IntPtr.Zero
            Public pSIPClientData As IntPtr = IntPtr.Zero
            ''' <summary>
            ''' The defaults ask for no UI and no revocation check. The file choice means pFile must
            ''' point at a WINTRUST_FILE_INFO.
            ''' </summary>
            Public dwUIChoice As Integer = WTD_UI_NONE
            Public fdwRevocationChecks As Integer = WTD_REVOKE_NONE
            Public dwUnionChoice As Integer = WTD_CHOICE_FILE
            Public pFile As IntPtr
            ''' <summary>
            ''' A state action of 0 keeps no verifier state, so no second call is needed to release
            ''' it.
            ''' </summary>
            Public dwStateAction As Integer = 0
            Public hWVTStateData As IntPtr = IntPtr.Zero
            Public pwszURLReference As IntPtr = IntPtr.Zero
            Public dwProvFlags As Integer = 0
            Public dwUIContext As Integer = 0
        End Class

        Private Const WTD_UI_NONE As Integer = 2
        Private Const WTD_REVOKE_NONE As Integer = 0
        Private Const WTD_CHOICE_FILE As Integer = 1

        ''' <summary>WINTRUST_ACTION_GENERIC_VERIFY_V2</summary>
        Private Shared ReadOnly GenericVerifyV2 As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")

        ''' <summary>
        ''' LPStruct passes the GUID by pointer.
        ''' </summary>
        <DllImport("wintrust.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function WinVerifyTrust(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> ByVal pgActionID As Guid, ByVal pWVTData As WINTRUST_DATA) As Integer
        End Function

        ''' <summary>
        ''' True when the file carries a valid embedded signature.
        ''' </summary>
        Public Shared Function VerifyEmbeddedSignature(ByVal fileName As String) As Boolean
            Dim fileInfo As New WINTRUST_FILE_INFO
            fileInfo.pcwszFilePath = fileName
            Dim data As New WINTRUST_DATA
            ' The memory for the file info must be unmanaged, because pFile is a raw pointer.
            data.pFile = Marshal.AllocHGlobal(Marshal.SizeOf(fileInfo))
            Try
                ' The block is freshly allocated, so there is no old structure to delete first.
                Marshal.StructureToPtr(fileInfo, data.pFile, False)
                ' Only a status of 0 counts as a valid signature. Any other status returns False.
                Return WinVerifyTrust(IntPtr.Zero, GenericVerifyV2, data) = 0
            Finally
                ' Runs even when the call throws, so the block is always freed.
                Marshal.FreeHGlobal(data.pFile)
            End Try
        End Function
    End Class
End Namespace
