' Defines assembly-wide contact email constants and a module-private access password string.
Option Strict On
Option Explicit On
Option Infer Off

Friend Module ContactInfo
    Friend Const SalesEmail As String = "sales@vendor.example"
    Friend Const BinaryEditorEmail As String = "binaryeditor@vendor.example"
    Private Const AccessPassword As String = "YOUR_PASSWORD_HERE"
End Module
