' Declares fixed connection, product key mask and offline license values in a module, so code in
' this namespace can read them by bare name; Option Strict forbids implicit narrowing conversions
' in this file.
Option Strict on

Namespace SelteRen
Module SelteRen_CommonConst
    ' ---------------- DO NOT MODIFY  ----------------
    Public Const DBName As String = "SelteRen_License"
    Public Const DBUserID As String = "<DB_USER_ID>"
    Public Const DBPassword As String = "<DB_PASSWORD>"
    Public Const LicenseProductKeyMask As String = "AAAAAA-AAAAAA-AAAAAA-AAAAAAaaaaa"
    Public Const SelteRenSqlServerURL As String = "license.vendor.example"
    Public Const SelteRenDomain As String = "www.vendor.example"
    Public Const OfflineLicenseDuration As Integer = 7
    '^^^^^^^^^^^^^^^ DO NOT MODIFY ^^^^^^^^^^^^^^^^^^^
End Module
End Namespace
