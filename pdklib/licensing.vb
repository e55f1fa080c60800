Imports ADODB
Imports System.Web

''' <summary>
''' This module's purpose is:
''' 1. Maintain and enforce standard levels of licensing
''' 2. Determine the edition of the current database and serial number      
''' </summary>
Public Module Licensing

    ''' <summary>Level or style of *this* installation. Is this a standard version.</summary>
    Public Enum EditionEnum As Integer
        ''' <summary>
        ''' Zero is the Integer default, so an edition never assigned reads as None.
        ''' </summary>
        None = 0
        ImportExport = 1
        Standard = 2
        NDA = 3
        Partner = 4
        Internal = 5
    End Enum

    ''' <summary>Product keys this app is aware of.  Used for serial number consistency checks.</summary>
    Public Const PROD_KEY_IMPEXP As String = "pdk_ieo"
    Public Const PROD_KEY_STANDARD As String = "pdk_std"
    Public Const PROD_KEY_NDA As String = "pdk_nda"
    Public Const PROD_KEY_PARTNER As String = "pdk_par"
    Public Const PROD_KEY_INTERNAL As String = "pdk_int"

    ''' <summary>List of all serial numbers to be treated as INTERNAL.</summary>
    Private InternalSerials As List(Of String) = Nothing

    ''' <summary>
    ''' 1.  For internal license validation purposes, request serial number from application database.
    ''' 2.  Enforce restricted functionality: checking license based upon internal KEY and SerialNumber
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Compares INTERNAL keys to indicate internal/free version
    ''' If the INTERNAL product key is invalid, check internal serial numbers allowed to override product key values
    ''' Retrieves the package delivery product key from the application database and correlates it with a specific local EDITION:
    ''' </remarks>
    Public Function DiscoverEdition(ByRef session As Session) As EditionEnum
        ' Tests editions in a fixed order and the first match wins: internal key, internal serial
        ' list, NDA, Partner, Standard, ImportExport. Each key test is a separate database call.
        Dim _determinedEdition As EditionEnum
        Dim _adminPassword As String = Nothing
        Dim _result As Boolean = False

        ' The list is rebuilt on every call, so repeated calls do not add duplicates.
        InternalSerials = New List(Of String)()
        InternalSerials.Add("INTERNAL-SERIAL-0001")
        InternalSerials.Add("INTERNAL-SERIAL-0002")
        InternalSerials.Add("INTERNAL-SERIAL-0003")
        InternalSerials.Add("INTERNAL-SERIAL-0004")
        InternalSerials.Add("INTERNAL-SERIAL-0005")
        InternalSerials.Add("INTERNAL-SERIAL-0006")
        InternalSerials.Add("INTERNAL-SERIAL-0007")

        '#######################################################
        '    STEP 1.  if INTERNAL package or internal serial number, then return INTERNAL edition.
        '#######################################################
        If _result = False Then
            If TestOneEdition(session, PROD_KEY_INTERNAL, _adminPassword) = True Then
                ' matched product key
                _determinedEdition = EditionEnum.Internal
                _result = True
            End If
        End If

        If _result = False Then
            ' A serial in the list yields Internal even when the database did not validate the
            ' internal key.
            If InternalSerials.Contains(Helpers.GetPlusConfigItem(session, "SerialNumber")) Then
                ' matched serial number
                _determinedEdition = EditionEnum.Internal
                _result = True
            End If
        End If

        '#######################################################
        '    STEP 2.  if NDA package, then return NDA edition.
        '#######################################################
        If _result = False Then
            If TestOneEdition(session, PROD_KEY_NDA, _adminPassword) = True Then
                ' matched product key
                _determinedEdition = EditionEnum.NDA
                _result = True
            End If
        End If
        '#######################################################
        '    STEP 2a.  if PARTNER package, then return PARTNER edition.
        '#######################################################
        If _result = False Then
            If TestOneEdition(session, PROD_KEY_PARTNER, _adminPassword) = True Then
                ' matched product key
                _determinedEdition = EditionEnum.Partner
                _result = True
            End If
        End If

        '#######################################################
        '    STEP 3.  if STANDARD package, then return STANDARD edition.
        '#######################################################
        If _result = False Then
            If TestOneEdition(session, PROD_KEY_STANDARD, _adminPassword) = True Then
                ' matched product key
                _determinedEdition = EditionEnum.Standard
                _result = True
            End If
        End If

        '#######################################################
        '    STEP 4.  if IMPORT/EXPORT package, then return IMPORT/EXPORT edition.
        '#######################################################
        If _result = False Then
            If TestOneEdition(session, PROD_KEY_IMPEXP, _adminPassword) = True Then
                ' matched product key
                _determinedEdition = EditionEnum.ImportExport
                _result = True
            End If
        End If

        '#######################################################
        ' STEP 5 NO KEY/EDITION MATCH!            
        '#######################################################
        If _result = False Then
            ' None is returned only when every key test and the serial check fail.
            _determinedEdition = EditionEnum.None
        End If

        Return _determinedEdition
    End Function

    ''' <summary>
    ''' Tests to see if license information suggests a particular (specified) edition. 
    ''' </summary>
    ''' <param name="ProductKey">string indicating which edition to test. 
    ''' References PROD_KEY_NDA, PROD_KEY_STANDARD, etc...</param>
    ''' <returns>Boolean.  True if the requested edition matches the current edition.</returns>
    ''' <remarks></remarks>
    Function TestOneEdition(ByRef session As Session, ByRef ProductKey As String, ByRef ResultText As String) As Boolean
        Dim _result As Boolean = False

        Try

            Dim rst As Recordset
            Dim status As Int16
            Dim message As String
            Dim result As Boolean

            Err.Clear()
            ' Single quotes are doubled so the key cannot end the SQL string literal.
            rst = Module1.SQLCommand(session, "EXEC dbo.spSys_ValidateLicense @Immutable_Product_Key = '" & Replace(ProductKey, "'", "''") & "'")
            If Err.Number <> 0 Then
                result = False
                ResultText = "Invalid licensing information found."
                Exit Try
            End If
            ' Column 0 is read as the status and column 1 as the message.
            status = rst(0).Value
            message = rst(1).Value

            ' Either a status of 1 or a message containing "Product licensed" counts as a match.
            If status = 1 OrElse message.Contains("Product licensed") Then
                _result = True
            Else
                _result = False
                ResultText = message
            End If

        Catch ex As Exception
            ' don't do anything - just let the function return the default value
        End Try

        Return _result
    End Function

End Module
