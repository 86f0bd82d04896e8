' Stand-in for WMI's System.Management on a machine without WMI (Mono on Linux). It holds only the
' members that GetVolumeSN calls, and answers Win32_LogicalDisk for the system volume, the root "/",
' as WMI answers for C: on Windows: Caption "C:" and the volume's own serial, here the low 32 bits
' of the file system ID that statvfs gives for "/", as 8 hex digits.
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace System.Management

    Public Class ManagementObject
        Private ReadOnly myProperties As New PropertyDataCollection

        Public Sub New(path As String)
            If path.Replace("""", "'") = "Win32_LogicalDisk='/'" Then
                myProperties.Add(New PropertyData("Caption", "C:"))
                myProperties.Add(New PropertyData("VolumeSerialNumber", RootVolumeSerial()))
            End If
        End Sub

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Return myProperties
            End Get
        End Property

        ' struct statvfs on 64-bit Linux is 14 longs and an int array; f_fsid is the ninth long.
        Private Declare Function statvfs Lib "libc" (path As String, <Out> buf As Long()) As Integer

        Private Shared Function RootVolumeSerial() As String
            Dim buf(15) As Long
            If statvfs("/", buf) <> 0 Then Return Nothing
            Return (buf(8) And &HFFFFFFFFL).ToString("X8")
        End Function
    End Class

    Public Class PropertyData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class PropertyDataCollection
        Implements IEnumerable

        Private ReadOnly myItems As New ArrayList

        Friend Sub Add(item As PropertyData)
            myItems.Add(item)
        End Sub

        Public Function GetEnumerator() As PropertyDataEnumerator
            Return New PropertyDataEnumerator(myItems.GetEnumerator())
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Class PropertyDataEnumerator
            Implements IEnumerator

            Private ReadOnly myInner As IEnumerator

            Friend Sub New(inner As IEnumerator)
                myInner = inner
            End Sub

            Public ReadOnly Property Current As PropertyData
                Get
                    Return CType(myInner.Current, PropertyData)
                End Get
            End Property

            Private ReadOnly Property CurrentUntyped As Object Implements IEnumerator.Current
                Get
                    Return myInner.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Return myInner.MoveNext()
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                myInner.Reset()
            End Sub
        End Class
    End Class

End Namespace
