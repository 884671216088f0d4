' Provides the big-endian flavour of the UFS volume. The constructor tags the volume type, sets
' the byte-order mode, and installs nested structure objects for the geometry, the backup
' geometry, the primary header and the label table. Each nested class overrides its base class's
' conversion hooks so that they forward to the AppState byte-swapping helpers. The outer class
' overrides its own hooks the same way, so values pass through one set of swap routines whether
' they are converted by the volume or by an installed structure.
Imports System.Runtime.InteropServices

Friend NotInheritable Class BigEndianFileSystem
    Inherits UfsVolume


    Public Sub New()
        ' The type is tagged first. Primary and backup geometry then get two separate
        ' DefaultConverter instances rather than one shared object.
        SetFileSystemType(FileSystemDefs.FsType.UfsBE)

        _imageStream = AppState.ByteOrderMode.BigEndian
        _geometry = New DefaultConverter()
        _backupGeometry = New DefaultConverter()
        _primaryHeader = New UInt32Swapper()
        _labelTable = New AlternateConverter()
    End Sub

    ''' <summary>
    ''' Replaces the base UfsVolume hook, forwarding unchanged to AppState.SwapUInt16; the two
    ''' overrides below do the same for their widths.
    ''' </summary>
    Protected Overrides Function SwapUInt16(ByVal value As UInt16) As UInt16

        Return AppState.SwapUInt16(value)
    End Function

    Protected Overrides Function ConvertUInt32(ByVal value As UInt32) As UInt32

        Return AppState.SwapUInt32(value)
    End Function

    Protected Overrides Function SwapInt64(ByVal value As Int64) As Int64

        Return AppState.SwapInt64(value)
    End Function


    ''' <summary>
    ''' Explicit layout with 1-byte packing matches the other nested structure classes. This
    ''' converter overrides five hooks (Int32, Int64, UInt16, UInt32, UInt64), all forwarding to
    ''' AppState.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Protected NotInheritable Class DefaultConverter
        Inherits UfsVolume.VolumeGeometry

        Protected Overrides Function SwapInt32(ByVal value As Int32) As Int32

            Return AppState.SwapInt32(value)
        End Function

        Protected Overrides Function SwapInt64(ByVal value As Int64) As Int64

            Return AppState.SwapInt64(value)
        End Function
        Protected Overrides Function SwapUInt16(ByVal value As UInt16) As UInt16

            Return AppState.SwapUInt16(value)
        End Function
        Protected Overrides Function SwapUInt32(ByVal value As UInt32) As UInt32

            Return AppState.SwapUInt32(value)
        End Function
        Protected Overrides Function SwapUInt64(ByVal value As UInt64) As UInt64

            Return AppState.SwapUInt64(value)
        End Function

    End Class


    ''' <summary>
    ''' Overrides five LabelTable hooks. The 32-bit unsigned one is named ConvertUInt32 here,
    ''' mirroring the outer class, while the others use Swap names.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class AlternateConverter
        Inherits UfsVolume.LabelTable

        Protected Overrides Function SwapInt64(ByVal value As Int64) As Int64

            Return AppState.SwapInt64(value)
        End Function
        Protected Overrides Function SwapUInt16(ByVal value As UInt16) As UInt16

            Return AppState.SwapUInt16(value)
        End Function
        Protected Overrides Function ConvertUInt32(ByVal value As UInt32) As UInt32

            Return AppState.SwapUInt32(value)
        End Function
        Protected Overrides Function SwapUInt64(ByVal value As UInt64) As UInt64

            Return AppState.SwapUInt64(value)
        End Function
        Protected Overrides Function SwapInt32(ByVal value As Int32) As Int32

            Return AppState.SwapInt32(value)
        End Function
    End Class


    ''' <summary>
    ''' Only the UInt32 hook is overridden, so every other width keeps VolumeHeader's own behaviour.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Protected NotInheritable Class UInt32Swapper
        Inherits UfsVolume.VolumeHeader

        Protected Overrides Function SwapUInt32(ByVal value As UInt32) As UInt32

            Return AppState.SwapUInt32(value)
        End Function

    End Class
End Class
