Imports Teldatra.CadLib

''' <summary>
''' The PLC database of a project's drawing source: the data points and main parts of its
''' controllers, and which drawing part each one is connected to.
''' </summary>
Public Interface IPLCDatabase
    ''' <summary>
    ''' The data points that no drawing part is connected to yet.
    ''' </summary>
    Function GetFreeDataPoints() As List(Of PLCDataPoint)
    ''' <summary>
    ''' Writes back the page, position and connected state of the given data points.
    ''' </summary>
    Sub UpdateDataPoints(Points As List(Of PLCDataPoint))
    ''' <summary>
    ''' Frees the data points and main parts of the PLC parts on Page. True when any was freed.
    ''' </summary>
    Function DisconnectParts(Page As WSPage, Ranges As List(Of AOKRange)) As Boolean
    ''' <summary>
    ''' Adds the PLC texts of a part as new data points.
    ''' </summary>
    Sub WritePLCDataToDB(Data As List(Of PLCData), Ranges As List(Of AOKRange))
    ''' <summary>
    ''' Fills the PLC texts of a part from the data points of the main part Id.
    ''' </summary>
    Sub WritePLCDataToPart(Id As String, Data As List(Of PLCData))
    ''' <summary>
    ''' The main parts that no drawing part is connected to yet.
    ''' </summary>
    Function GetFreeMainParts() As List(Of PLCMainPart)
    ''' <summary>
    ''' Marks the main part Id as drawn on page PageId with the given state.
    ''' </summary>
    Sub ConnectMainPart(Id As String, PageId As String, State As Integer)
    Sub Close()
End Interface
