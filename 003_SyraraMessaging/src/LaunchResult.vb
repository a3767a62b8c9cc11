''' <summary>
''' LaunchWaMe returns Launched and CopyToClipboard returns Copied; both return Failed otherwise.
''' </summary>
Public Enum LaunchResult
    Launched
    Copied
    Failed
End Enum
