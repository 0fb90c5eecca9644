' Stand-in for the MadMilkman.Ini library, which no package registry here serves.
' Only the members that TalraVo (VarsSubs, PdvAud) calls; reading and writing the
' file is handed on to the ini-parser-netstandard package (IniParser).
Imports System.IO
Imports IniParser.Model
Imports IniParser.Parser

Namespace MadMilkman.Ini

    Public Class IniOptions
    End Class

    Public Class IniFile
        Public ReadOnly Property Sections As New IniSectionCollection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The options are ignored here, whereas in MadMilkman.Ini they set things such as the
        ''' encoding and the comment and delimiter characters used to read and write the file.
        ''' </summary>
        Public Sub New(options As IniOptions)
        End Sub

        Public Sub Load(stream As Stream)
            Dim data As IniData
            Using reader As New StreamReader(stream)
                data = New IniDataParser().Parse(reader.ReadToEnd())
            End Using
            For Each sectionData As SectionData In data.Sections
                Dim section As IniSection = Sections.Add(sectionData.SectionName)
                For Each keyData As KeyData In sectionData.Keys
                    section.Keys.Add(keyData.KeyName, keyData.Value)
                Next
            Next
        End Sub

        Public Sub Load(path As String)
            Using stream As Stream = File.OpenRead(path)
                Load(stream)
            End Using
        End Sub

        ''' <summary>
        ''' Comments in the loaded file are never copied into the sections and keys, so saving drops
        ''' them, whereas MadMilkman.Ini keeps the comments of its sections and keys.
        ''' </summary>
        Public Sub Save(path As String)
            Dim data As New IniData
            For Each section As IniSection In Sections
                data.Sections.AddSection(section.Name)
                For Each key As IniKey In section.Keys
                    data.Sections(section.Name).AddKey(key.Name, key.Value)
                Next
            Next
            File.WriteAllText(path, data.ToString())
        End Sub
    End Class

    Public Class IniSection
        Public ReadOnly Property Name As String
        Public ReadOnly Property Keys As New IniKeyCollection

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class IniKey
        Public ReadOnly Property Name As String
        Public Property Value As String

        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Items kept in the order added and found by name, ignoring case.</summary>
    Public MustInherit Class IniItemCollection(Of T)
        Implements IEnumerable(Of T)

        Protected ReadOnly items As New List(Of T)
        Protected MustOverride Function ItemName(item As T) As String

        Public Function Contains(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return Find(name)
            End Get
        End Property

        Private Function Find(name As String) As T
            Return items.FirstOrDefault(Function(i) String.Equals(ItemName(i), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class IniSectionCollection
        Inherits IniItemCollection(Of IniSection)

        Protected Overrides Function ItemName(item As IniSection) As String
            Return item.Name
        End Function

        Public Function Add(name As String) As IniSection
            Dim section As New IniSection(name)
            items.Add(section)
            Return section
        End Function
    End Class

    Public Class IniKeyCollection
        Inherits IniItemCollection(Of IniKey)

        Protected Overrides Function ItemName(item As IniKey) As String
            Return item.Name
        End Function

        Public Function Add(name As String, Optional value As String = "") As IniKey
            Dim key As New IniKey(name, value)
            items.Add(key)
            Return key
        End Function
    End Class

End Namespace
