''' <summary>
''' Holds one map entry's identifier, sunlight, economy and security values, and system number and
''' node, with the name and description stored raw and looked up through the translation module
''' whenever they are read.
''' </summary>
Public Class map_Default
    Public Id As String
    Private mName, mDescription As String
    Public ReadOnly Property Name As String
        Get
            ' The lookup runs on every read and is not cached, so the text is not fixed when the
            ' object is built.
            Name = module_translate.Languages.GetText(mName)
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Description = module_translate.Languages.GetText(mDescription)
        End Get
    End Property
    Public Sunlight, Economy, Security As Single
    Public SystemId As Integer
    Public System As xml_node
    ''' <summary>
    ''' The macro argument becomes Id.
    ''' </summary>
    Public Sub New(macro As String, name As String, description As String, sunlight As Single, economy As Single, security As Single, systemId As Integer, system As xml_node)
        Id = macro
        mName = name
        mDescription = description
        Me.Sunlight = sunlight
        Me.Economy = economy
        Me.Security = security
        Me.SystemId = systemId
        Me.System = system
    End Sub
End Class
