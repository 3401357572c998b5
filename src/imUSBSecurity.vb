Imports System.Management
Imports System.Windows.Forms

Public Class imUSBSecurity

    ''' <summary>
    ''' Appended to the drive serial in CreateSecurityNumber2, so when the serial is shorter than 20
    ''' characters the tail of this key fills the 20-character window.
    ''' </summary>
    Private TermSuperKey As String = StringTable.ai(-46216401)
    ''' <summary>
    ''' VerifyUSB compares its StringText argument against this value, and shows a message box
    ''' whenever the two differ.
    ''' </summary>
    Private StringNone As String = StringTable.ai(-46216440)

    Private MD5Object As System.Security.Cryptography.MD5

    Private Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Short

    Public Sub New()
        MD5Object = New System.Security.Cryptography.MD5CryptoServiceProvider()
    End Sub


  
    ''' <summary>
    ''' Hashes the UTF-8 bytes of value, then decodes the 16 raw digest bytes as UTF-8 text instead
    ''' of formatting them as hex.
    ''' </summary>
    Private Function MD5Hash(ByVal value As String) As String

    Dim byteSource() As Byte
    Dim byteHash() As Byte
    Dim Md5Hasher As System.Security.Cryptography.MD5
    byteSource = System.Text.Encoding.UTF8.GetBytes(value)
    Md5Hasher = New System.Security.Cryptography.MD5CryptoServiceProvider()
    byteHash = Md5Hasher.ComputeHash(byteSource)

    Return System.Text.Encoding.UTF8.GetString(byteHash)

    End Function

''' <summary>
''' Builds a 20-character code by picking characters from the first 20 of serial plus key. The
''' picked positions are 1,6,16,13,2,4,11,15,5,10,9,3,1,4,12,19,15,4,2,12, so "ABCDEFGHIJKLMNOPQRST"
''' becomes "AFPMBDKOEJICADLSODBL". Positions 7, 8, 14, 17, 18 and 20 never reach the output.
''' </summary>
Private Function CreateSecurityNumber2(ByVal OriginalString As String) As String
        Dim OriginalStringX As String = OriginalString & TermSuperKey

        Dim OutputString As String = String.Empty 'return this value

        ' Mid is 1-based and returns an empty string past the end, so a combined string shorter
        ' than 20 characters gives a shorter code.
        Dim WorkingX As String = Mid(OriginalStringX, 1, 20)

        'assign new letters
        Dim Letter1 As String = Mid(WorkingX, 1, 1)
        Dim Letter2 As String = Mid(WorkingX, 2, 1)
        Dim Letter3 As String = Mid(WorkingX, 3, 1)
        Dim Letter4 As String = Mid(WorkingX, 4, 1)
        Dim Letter5 As String = Mid(WorkingX, 5, 1)
        Dim Letter6 As String = Mid(WorkingX, 6, 1)
        Dim Letter7 As String = Mid(WorkingX, 7, 1)
        Dim Letter8 As String = Mid(WorkingX, 8, 1)
        Dim Letter9 As String = Mid(WorkingX, 9, 1)

        Dim LetterA As String = Mid(WorkingX, 10, 1)
        Dim LetterB As String = Mid(WorkingX, 11, 1)
        Dim LetterC As String = Mid(WorkingX, 12, 1)
        Dim LetterD As String = Mid(WorkingX, 13, 1)
        Dim LetterE As String = Mid(WorkingX, 14, 1)
        Dim LetterF As String = Mid(WorkingX, 15, 1)
        Dim LetterG As String = Mid(WorkingX, 16, 1)
        Dim LetterH As String = Mid(WorkingX, 17, 1)
        Dim LetterI As String = Mid(WorkingX, 18, 1)
        Dim LetterJ As String = Mid(WorkingX, 19, 1)
        Dim LetterK As String = Mid(WorkingX, 20, 1)

        'resort letters
        OutputString = Letter1 & Letter6 & LetterG & LetterD & Letter2 & Letter4 & LetterB & LetterF & Letter5 & LetterA & Letter9 & Letter3 & Letter1 & Letter4 & LetterC & LetterJ & LetterF & Letter4 & Letter2 & LetterC

        Return OutputString
    End Function
    ''' <summary>
    ''' Checks the drive that holds the application's own folder. ValidatedYN is set True only when
    ''' the scrambled serial equals USBCode; otherwise it keeps the caller's value or becomes False
    ''' on an exception.
    ''' </summary>
    Public Sub VerifyUSB(ByVal USBCode As String, ByRef ValidatedYN As Boolean, Optional ByVal StringText As String = "None")
        Dim DriveLetter As String = My.Application.Info.DirectoryPath.Chars(0)

        Dim WorkingISN As String

        Dim DriveLetterPath As String = DriveLetter & StringTable.ai(-46216270)

        If StringText <> StringNone Then
            Dim str As Object = StringTable.ai(-46216262)
            MessageBox.Show(str, StringTable.ai(-46216653))
        End If

        ' This call is outside the Try blocks, so WMI errors and the ApplicationException from
        ' GetUSBSecurityNumber reach the caller.
        WorkingISN = GetUSBSecurityNumber(DriveLetterPath)

        Try
            Dim RetryValue As String = String.Empty
            Try
                RetryValue = CreateSecurityNumber2(WorkingISN)

                If RetryValue = USBCode Then
                    ValidatedYN = True
                End If

            Catch ex As Exception
                ValidatedYN = False
            End Try

        Catch ex As Exception
            ValidatedYN = False
        End Try

    End Sub
    ''' <summary>
    ''' Walks WMI associations from the logical drive to its partitions and on to their disks. It
    ''' then scans every instance of the disk class for one whose matching property equals the
    ''' related disk's. Returns an empty string if nothing matches, and the last match if several
    ''' do.
    ''' </summary>
    Public Function GetUSBSecurityNumber(ByVal DriveLetter As String) As String

        Dim output As String = String.Empty

        Dim WorkingString As String = StringTable.ai(-46216670) & DriveLetter.TrimEnd("\"c) & StringTable.ai(-46216697)

        Dim WorkingDrive As New ManagementObject(WorkingString)
        For Each Partition As ManagementObject In WorkingDrive.GetRelated(StringTable.ai(-46216689))
            For Each WorkingDisk As ManagementObject In Partition.GetRelated(StringTable.ai(-46216603))
                Dim MoDisks As New ManagementClass(StringTable.ai(-46216603))
                For Each MoDisk As ManagementObject In MoDisks.GetInstances
                    ' A null property value makes ToString throw here.
                    If MoDisk(StringTable.ai(-46216609)).ToString() = WorkingDisk(StringTable.ai(-46216609)).ToString() Then
                        Dim deviceID As String = MoDisk(StringTable.ai(-46216632)).ToString()
                        ' A device ID without the required prefix aborts the lookup with an
                        ' exception naming the drive.
                        If Not deviceID.StartsWith(StringTable.ai(-46216514)) Then
                            Throw New ApplicationException(DriveLetter & StringTable.ai(-46216536))
                        End If

                        Dim data As String() = deviceID.Split(StringTable.ai(-46216463).ToCharArray())

                        ' Takes the second-to-last piece, so splitting into "a","b","c" yields
                        ' "b". A single piece makes the index -1 and throws.
                        output = data(data.Length - 2)
                    End If
                Next
            Next
        Next

        Return output
    End Function

End Class
