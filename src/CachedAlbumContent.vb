' Lets the Crystal Reports caching layer create AlbumContent reports on demand. The report is
' marked cacheable, uses the default timeout and does not share database logon info. Every setter
' ignores its value.
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System.Drawing

<ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedAlbumContent
  Inherits Component
  Implements ICachedReport

  Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
    Get
      Return True
    End Get
    Set
      ' Do nothing
    End Set
  End Property

  Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
    Get
      Return False
    End Get
    Set
      ' Do nothing
    End Set
  End Property

  Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
    Get
      Return CachedReportConstants.DEFAULT_TIMEOUT
    End Get
    Set
      ' Do nothing
    End Set
  End Property


  ''' <summary>
  ''' Builds a new AlbumContent on each call and hands it this component's Site.
  ''' </summary>
  Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
    Dim rpt As AlbumContent = New AlbumContent()
    rpt.Site = Me.Site


    Return rpt
  End Function

  ''' <summary>
  ''' Returns Nothing, so no custom cache key is supplied for the request.
  ''' </summary>
  Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
    Return Nothing
  End Function

End Class
