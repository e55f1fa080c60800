''' <summary>
''' Levels of Session.AccountType (Helpers.SetMode: 1 import/export, 2 standard, 3 NDA, 4 partner,
''' 5 internal).
''' </summary>
Public Enum AccountTypes
    PackageLifeCycleManager = 4
End Enum
