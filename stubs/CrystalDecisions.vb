' Stand-in for the report engine (a renderer, not rebuilt): only what AlbumContent.vb and
' CachedAlbumContent.vb use. A report reads the names of its sections and parameters from the
' embedded resource that ResourceName names, a text file of "Section <name>" and
' "Parameter <name>" lines in report order. Nothing is rendered.
Namespace CrystalDecisions.Shared
    Public Interface IParameterField
        ReadOnly Property Name() As String
    End Interface

    Public Class ParameterField
        Implements IParameterField
        Private m_Name As String = ""

        Public Sub New(ByVal Name As String)
            m_Name = Name
        End Sub

        Public ReadOnly Property Name() As String Implements IParameterField.Name
            Get
                Return m_Name
            End Get
        End Property
    End Class

    Public Class ExportOptions
    End Class

    Public Class RequestContext
    End Class
End Namespace

Namespace CrystalDecisions.ReportSource
    Public Interface ICachedReport
        Property IsCacheable() As Boolean
        Property ShareDBLogonInfo() As Boolean
        Property CacheTimeOut() As TimeSpan
        Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String
    End Interface

    Public Class CachedReportConstants
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromHours(6)
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class Section
        Private m_Name As String = ""

        Public Sub New(ByVal Name As String)
            m_Name = Name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property
    End Class

    Public Class ReportDefinition
        Private m_Sections As New List(Of Section)

        Public ReadOnly Property Sections() As List(Of Section)
            Get
                Return m_Sections
            End Get
        End Property
    End Class

    Public Class DataDefinition
        Private m_ParameterFields As New List(Of CrystalDecisions.Shared.IParameterField)

        Public ReadOnly Property ParameterFields() As List(Of CrystalDecisions.Shared.IParameterField)
            Get
                Return m_ParameterFields
            End Get
        End Property
    End Class

    Public Class ReportDocument
        Inherits System.ComponentModel.Component
        Private m_ReportDefinition As New ReportDefinition
        Private m_DataDefinition As New DataDefinition

        Public ReadOnly Property ReportDefinition() As ReportDefinition
            Get
                Return m_ReportDefinition
            End Get
        End Property

        Public ReadOnly Property DataDefinition() As DataDefinition
            Get
                Return m_DataDefinition
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A report compiled into the assembly of the class that derives from this one.
    ''' </summary>
    Public Class ReportClass
        Inherits ReportDocument

        Public Overridable Property ResourceName() As String
            Get
                Return ""
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        Public Sub New()
            Dim ReportAssembly As System.Reflection.Assembly = Me.GetType().Assembly
            For Each Resource As String In ReportAssembly.GetManifestResourceNames()
                ' Unlike the real engine, which loads a compiled report from the resource, this
                ' stub reads text; a resource matches by its full name or by ending in "." and
                ' ResourceName, the form an embedded file takes after the assembly's root
                ' namespace.
                If Resource.EndsWith("." & ResourceName) Or Resource = ResourceName Then
                    Using Reader As New IO.StreamReader(ReportAssembly.GetManifestResourceStream(Resource))
                        While Reader.Peek() >= 0
                            Dim Fields() As String = Reader.ReadLine().Split(New Char() {" "c}, 2)
                            If Fields(0) = "Section" Then ReportDefinition.Sections.Add(New Section(Fields(1)))
                            If Fields(0) = "Parameter" Then DataDefinition.ParameterFields.Add(New CrystalDecisions.Shared.ParameterField(Fields(1)))
                        End While
                    End Using
                End If
            Next
        End Sub
    End Class
End Namespace
