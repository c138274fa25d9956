''' <summary>
''' What the shell's thumbnail extraction (IExtractImage, declared in ShellNative) is told to do.
''' </summary>
Friend NotInheritable Class NativeMethods

    <Flags()> _
    Friend Enum ExtractFlags
        OrigSize = &H40
        Quality = &H200
    End Enum

End Class
