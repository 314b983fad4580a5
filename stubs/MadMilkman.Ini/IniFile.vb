' Stand-in for MadMilkman.Ini, which NuGet does not serve: only the members that VarsSubs calls.
' Reading and writing are handed to ini-parser-netstandard (IniParser). Names compare without case.
Imports System.IO
Imports IniParser
Imports IniParser.Model
Imports IniParser.Parser

Namespace Global.MadMilkman.Ini

    Public Class IniOptions
    End Class

    Public Class IniFile
        Friend Data As IniData = New IniDataCaseInsensitive
        Public ReadOnly Property Sections As IniSectionCollection

        ''' <summary>
        ''' options is ignored in this stub, which always compares names without case and lets a
        ''' later duplicate key replace an earlier one; MadMilkman.Ini applies the IniOptions it is
        ''' given when loading and saving.
        ''' </summary>
        Public Sub New(Optional ByVal options As IniOptions = Nothing)
            Sections = New IniSectionCollection(Me)
        End Sub

        Public Sub Load(ByVal stream As Stream)
            Dim parser As New IniDataParser
            parser.Configuration.CaseInsensitive = True
            parser.Configuration.AllowDuplicateKeys = True
            parser.Configuration.OverrideDuplicateKeys = True
            Using reader As New StreamReader(stream)
                Data = New StreamIniDataParser(parser).ReadData(reader)
            End Using
        End Sub

        Public Sub Load(ByVal path As String)
            Load(File.OpenRead(path))
        End Sub

        Public Sub Save(ByVal path As String)
            Using writer As New StreamWriter(path, False)
                Call New StreamIniDataParser().WriteData(writer, Data)
            End Using
        End Sub
    End Class

    Public Class IniSectionCollection
        Implements IEnumerable(Of IniSection)
        Private ReadOnly file As IniFile

        Friend Sub New(ByVal file As IniFile)
            Me.file = file
        End Sub

        Public Function Add(ByVal name As String) As IniSection
            file.Data.Sections.AddSection(name)
            Return Item(name)
        End Function

        Public Function Contains(ByVal name As String) As Boolean
            Return file.Data.Sections.ContainsSection(name)
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As IniSection
            Get
                Return New IniSection(file.Data.Sections.GetSectionData(name))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of IniSection) Implements IEnumerable(Of IniSection).GetEnumerator
            Return file.Data.Sections.Select(Function(s) New IniSection(s)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class IniSection
        Private ReadOnly section As SectionData
        Public ReadOnly Property Keys As IniKeyCollection

        Friend Sub New(ByVal section As SectionData)
            Me.section = section
            Keys = New IniKeyCollection(section.Keys)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return section.SectionName
            End Get
        End Property
    End Class

    Public Class IniKeyCollection
        Implements IEnumerable(Of IniKey)
        Private ReadOnly keys As KeyDataCollection

        Friend Sub New(ByVal keys As KeyDataCollection)
            Me.keys = keys
        End Sub

        Public Function Add(ByVal name As String, ByVal value As String) As IniKey
            keys.AddKey(name, value)
            Return Item(name)
        End Function

        Public Function Contains(ByVal name As String) As Boolean
            Return keys.ContainsKey(name)
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As IniKey
            Get
                Return New IniKey(keys.GetKeyData(name))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of IniKey) Implements IEnumerable(Of IniKey).GetEnumerator
            Return keys.Select(Function(k) New IniKey(k)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class IniKey
        Private ReadOnly key As KeyData

        Friend Sub New(ByVal key As KeyData)
            Me.key = key
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return key.KeyName
            End Get
        End Property

        Public Property Value As String
            Get
                Return key.Value
            End Get
            Set(ByVal value As String)
                key.Value = value
            End Set
        End Property
    End Class

End Namespace
