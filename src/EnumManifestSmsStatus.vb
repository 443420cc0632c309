''' <summary>
''' Manifest SMS states. Unknown is 0, which is also the default of an unset value.
''' </summary>
Public Enum EnumManifestSmsStatus
    Unknown = 0
    ManifestNotifySent = 1
    ManifestNextJobSent = 2
    ManifestNextJobFailed = 3
End Enum
