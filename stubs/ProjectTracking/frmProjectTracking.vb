''' <summary>
''' Stand-in for the ProjectTracking view assembly (a plug-in of the Projects module, not to be had
''' here): each of its views (VIEWNAME ProjectTracking.MaintenanceRequest, .Project, .ProjectTask,
''' .TaskNote) shows and writes the rows of its table as frmView does.
''' </summary>
Public Class frmProjectTracking
    Inherits RKbaseControlLib.frmView
End Class
