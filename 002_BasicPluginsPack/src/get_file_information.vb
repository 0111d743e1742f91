Imports gfCore
Imports gfInterface.Utils

''' <summary>
''' Copies the version resource strings of a file into values, one per field.
''' </summary>
<System.ComponentModel.Description("Set values with extended file information"), GroupAttribute("File")> _
Public Class get_file_information
    Inherits gfAction

    ''' <summary>
    ''' Reads the version resource of one file through FileVersionInfo and copies twelve of its
    ''' strings, each into its own gfValueClass field, by calling Raise_SetValue. Execute is the
    ''' only method: it reads the info once, then sends each field in declaration order. The result
    ''' starts as Return_StopProcessingThis and becomes Return_KeepProcessing only after every value
    ''' is set. Any exception is passed to Raise_Error as FormatError's text instead of being
    ''' rethrown. Each field is constructed with its own name as the string argument.
    ''' </summary>
    <System.ComponentModel.Description("File comments")> Public comments As New gfValueClass("comments")
    <System.ComponentModel.Description("Company that produced the file")> Public company_name As New gfValueClass("company_name")
    <System.ComponentModel.Description("Description of the file")> Public file_description As New gfValueClass("file_description")
    ''' <summary>
    ''' This receives the FileVersion string as stored in the resource, so its text need not follow
    ''' the four-part form given in the description.
    ''' </summary>
    <System.ComponentModel.Description("Version of the file (major number.minor number.build number.private part number)")> Public file_version As New gfValueClass("file_version")
    <System.ComponentModel.Description("Internal name of the file, if one exists")> Public internal_name As New gfValueClass("internal_name")
    <System.ComponentModel.Description("Default language string ")> Public language As New gfValueClass("language")
    <System.ComponentModel.Description("Copyright message")> Public copyright As New gfValueClass("copyright")
    <System.ComponentModel.Description("Trademarks associated with the file")> Public trademarks As New gfValueClass("trademarks")
    <System.ComponentModel.Description("The name the file was created with")> Public original_filename As New gfValueClass("original_filename")
    <System.ComponentModel.Description("Name of the product")> Public product_name As New gfValueClass("product_name")
    <System.ComponentModel.Description("Version number of the product")> Public product_version As New gfValueClass("product_version")
    <System.ComponentModel.Description("Specifies how the file differs from standard version")> Public special_build As New gfValueClass("special_build")


    ''' <summary>
    ''' File is passed to GetVersionInfo as given, so a relative path resolves against the current
    ''' directory.
    ''' </summary>
    Public Function Execute(<System.ComponentModel.Description("Filename")> ByVal File As String) As get_file_information.eReturnCode

        ' Starting from the stop code means every path that throws returns it without any further
        ' assignment.
        Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis

        Dim moVersionInfo As System.Diagnostics.FileVersionInfo

        Try

            ' GetVersionInfo throws for a missing file, so no value is set and the result stays
            ' Return_StopProcessingThis.
            moVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(File)

            ' Values are set in this order; an exception midway leaves the earlier ones set and
            ' skips the rest.
            Raise_SetValue(comments, moVersionInfo.Comments, False, True)
            Raise_SetValue(company_name, moVersionInfo.CompanyName, False, True)
            Raise_SetValue(file_description, moVersionInfo.FileDescription, False, True)
            Raise_SetValue(file_version, moVersionInfo.FileVersion, False, True)
            Raise_SetValue(internal_name, moVersionInfo.InternalName, False, True)
            ' Language is the language name text, such as "English (United States)", not a code.
            Raise_SetValue(language, moVersionInfo.Language, False, True)
            ' LegalCopyright and LegalTrademarks go into fields whose names drop the Legal prefix.
            Raise_SetValue(copyright, moVersionInfo.LegalCopyright, False, True)
            Raise_SetValue(trademarks, moVersionInfo.LegalTrademarks, False, True)
            Raise_SetValue(original_filename, moVersionInfo.OriginalFilename, False, True)
            Raise_SetValue(product_name, moVersionInfo.ProductName, False, True)
            Raise_SetValue(product_version, moVersionInfo.ProductVersion, False, True)
            Raise_SetValue(special_build, moVersionInfo.SpecialBuild, False, True)

            ' This is reached only when all twelve Raise_SetValue calls return without throwing.
            mReturn = eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            ' The exception is reported and handled here, so the caller learns of the failure only
            ' through the returned code.
            Raise_Error(FormatError(ex))
        End Try

        Return mReturn

    End Function

End Class
