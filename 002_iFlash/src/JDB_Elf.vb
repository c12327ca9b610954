Imports System.IO
Imports ELFSharp.ELF
Imports ELFSharp.ELF.Sections

Namespace Global.JDB_Elf

    ''' <summary>
    ''' The start addresses of a project's ELF sections. Reading the file is handed to the ELFSharp
    ''' package.
    ''' </summary>
    Public Class Elf
        Private mSectionStarts As New Dictionary(Of String, UInt32)

        ''' <summary>
        ''' Returns False for a missing file or one that is not a readable 32-bit ELF file.
        ''' </summary>
        Public Function Load(ByVal theFilename As String) As Boolean
            mSectionStarts.Clear()
            Dim theElf As IELF = Nothing
            Try
                If Not File.Exists(theFilename) OrElse Not ELFReader.TryLoad(theFilename, theElf) Then Return False
                Using theElf
                    For Each theSection As ISection In theElf.Sections
                        Dim theLoadedSection = TryCast(theSection, Section(Of UInt32))
                        If theLoadedSection Is Nothing Then Return False
                        mSectionStarts(theSection.Name) = theLoadedSection.LoadAddress
                    Next
                End Using
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Leaves theStart as it was when the loaded file has no section of that name.
        ''' </summary>
        Public Function GetSectionStart(ByVal theSectionName As String, ByRef theStart As UInt32) As Boolean
            If Not mSectionStarts.ContainsKey(theSectionName) Then Return False
            theStart = mSectionStarts(theSectionName)
            Return True
        End Function
    End Class

End Namespace
