Imports System
Imports System.Collections
Imports System.Management

''' <summary>
''' Console program that reads the security settings of the c:\tmp folder through WMI and prints the
''' trustees and access-control entries it finds.
''' </summary>
Class Tester

    Public Shared Sub Main()
        Try

            ' Create a ManagementPath to identity the object. 
            ' Create a ManagementObject to access the object.
            ' Create a ManagementBaseObject to get related 
            '   objects(in this case trustees) of the given object
            Dim relatedObject As ManagementBaseObject
            Dim path As ManagementPath
            path = New ManagementPath
            path.Server = "."
            path.NamespacePath = "root\cimv2"
            ' The relative path names the Win32_LogicalFileSecuritySetting instance for c:\tmp,
            ' with the backslash doubled as WMI object paths need; the server "." is the local
            ' machine.
            path.RelativePath = "Win32_LogicalFileSecuritySetting.Path='c:\\tmp'"

            Dim thisObject As ManagementObject
            thisObject = New ManagementObject(path)

            ' Enumerates the objects WMI associates with the setting instance and prints each
            ' one's AccountName and SID.
            For Each relatedObject In thisObject.GetRelated()
                Console.WriteLine("Trustee: {0} " + vbTab + " SID [{1}]", _
                    relatedObject("AccountName"), relatedObject("SID"))
            Next


            ' Get an output ManagementBaseObject to get the 
            '  security descriptor of the current object.

            Dim outParam As ManagementBaseObject
            ' GetSecurityDescriptor takes no input parameters, so both the input object and the
            ' options are Nothing.
            outParam = thisObject.InvokeMethod("GetSecurityDescriptor", _
                Nothing, Nothing)

            ' ReturnValue should be 0, at this point, so proceed with the 
            ' call to enumerate the DACL
            Dim DaclObject As ManagementBaseObject()

            ' A ReturnValue of 0 means the descriptor was read; any other value means nothing
            ' further is printed.
            If outParam.Properties("ReturnValue").Value = 0 Then

                Dim secDesc As ManagementBaseObject
                secDesc = CType(outParam.Properties("Descriptor").Value, _
                    ManagementBaseObject)

                DaclObject = CType( _
                    secDesc.Properties("Dacl").Value, ManagementBaseObject())

                DumpACEs(DaclObject)

                Dim ownerObject As ManagementBaseObject
                ownerObject = CType(secDesc.Properties("Owner").Value, _
                    ManagementBaseObject)
            End If
        Catch ex As Exception
            ' Any exception from the WMI calls or casts is printed and ends Main.
            Console.WriteLine(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints each ACE in the DACL: its raw mask, flags and type, whether it denies or allows, its
    ''' trustee, and the name of every set bit of its access mask.
    ''' </summary>
    Public Shared Sub DumpACEs(ByVal DaclObject As ManagementBaseObject())
        ' Holds names indexed by bit position in the 32-bit access mask; positions without a name
        ' hold a single space.
        Dim FlagNames(31) As String
        FlagNames(0) = "FILE_READ_DATA"
        FlagNames(1) = "FILE_WRITE_DATA"
        FlagNames(2) = "FILE_APPEND_DATA"
        FlagNames(3) = "FILE_READ_EA"
        FlagNames(4) = "FILE_WRITE_EA"
        FlagNames(5) = "FILE_EXECUTE"
        FlagNames(6) = "FILE_DELETE_CHILD"
        FlagNames(7) = "FILE_READ_ATTRIBUTES"
        FlagNames(8) = "FILE_WRITE_ATTRIBUTES"
        FlagNames(9) = " "
        FlagNames(10) = " "
        FlagNames(11) = " "
        FlagNames(12) = " "
        FlagNames(13) = " "
        FlagNames(14) = " "
        FlagNames(15) = " "
        FlagNames(16) = "DELETE "
        FlagNames(17) = "READ_CONTROL"
        FlagNames(18) = "WRITE_DAC"
        FlagNames(19) = "WRITE_OWNER"
        FlagNames(20) = "SYNCHRONIZE "
        FlagNames(21) = " "
        FlagNames(22) = " "
        FlagNames(23) = " "
        FlagNames(24) = "ACCESS_SYSTEM_SECURITY"
        FlagNames(25) = "MAXIMUM_ALLOWED"
        FlagNames(26) = " "
        FlagNames(27) = " "
        FlagNames(28) = "GENERIC_ALL"
        FlagNames(29) = "GENERIC_EXECUTE"
        FlagNames(30) = "GENERIC_WRITE"
        FlagNames(31) = "GENERIC_READ"

        Dim ace As ManagementBaseObject
        For Each ace In DaclObject
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("mask: {0:X} - aceflags: {1} - acetype: {2}", _
                ace("AccessMask"), ace("AceFlags"), ace("AceType"))

            ' AceType 1 prints as denied; every other value prints as allowed.
            If ace("AceType").ToString() = "1" Then
                Console.WriteLine("DENIED ACE TYPE")
            Else
                Console.WriteLine("ALLOWED ACE TYPE")
            End If

            Dim trustee As ManagementBaseObject
            trustee = CType(ace("Trustee"), ManagementBaseObject)

            Console.WriteLine("Name: {0} - Domain: {1} - SID {2}" + vbLf, _
                trustee.Properties("Name").Value, _
                trustee.Properties("Domain").Value, _
                trustee.Properties("SIDString").Value)
            Dim flags As UInt32
            flags = DirectCast(ace("AccessMask"), UInt32)

            Dim cnt As Integer
            ' BitArray takes Integer values, so the UInt32 mask is reinterpreted byte for byte as
            ' Int32. A mask with bit 31 (GENERIC_READ) set becomes negative instead of overflowing
            ' a numeric conversion.
            cnt = BitConverter.ToInt32(BitConverter.GetBytes(flags), 0)
            Dim result As Boolean
            Dim mask As New BitArray(New Integer() {cnt})
            Dim indx As Integer

            indx = 0
            ' BitArray yields bit 0 first, so indx tracks the bit position. For example, mask
            ' &H1F01FF sets bits 0 to 8 and 16 to 20, which prints FILE_READ_DATA through
            ' FILE_WRITE_ATTRIBUTES, then DELETE, READ_CONTROL, WRITE_DAC, WRITE_OWNER and
            ' SYNCHRONIZE.
            For Each result In mask
                If result = True Then
                    Console.WriteLine(vbTab + "[{0}]", FlagNames(indx))
                End If
                indx = indx + 1
            Next result
        Next
    End Sub
End Class
