''' <summary>
''' Holds one game's shared state: its service objects, each built with a reference back to this
''' game, three sans-serif pixel fonts (20 bold, 13 and 15), the save folder and the selected hex.
''' The constructor creates the services first, then loads editobj.txt into EditObj, and only after
''' that reads the scenario file into Data. Save games go to the same folder as AppPath, and SelectX
''' and SelectY start at -1.
''' </summary>
Public Class GameClass
    Inherits GameClassSmall
    Public AIRunning As Boolean
    Public AppPath_SAVEGAMES As String
    Public DC2AIObj As DC2AIClass
    Public EditObj As EditClass
    Public EventRelatedObj As EventRelatedClass
    Public MarcFont1 As Font
    Public MarcFont3 As Font
    Public MarcFont4 As Font
    Public ProcessingObj As ProcessingClass
    Public SelectX As Integer
    Public SelectY As Integer
    Public SuperAdminRights As Boolean
    Public TempCombat As CombatClass

    ''' <summary>
    ''' Creates the game's services, loads the shipped scenario and the saved editobj.txt.
    ''' </summary>
    Public Sub New(Optional ByVal scenarioFile As String = "scenario.txt")
        ' Callers append file names to AppPath directly, so it must end with a separator.
        If Not AppPath.EndsWith(IO.Path.DirectorySeparatorChar) Then AppPath &= IO.Path.DirectorySeparatorChar
        AppPath_SAVEGAMES = AppPath
        MarcFont1 = New Font(FontFamily.GenericSansSerif, 20, FontStyle.Bold, GraphicsUnit.Pixel)
        MarcFont3 = New Font(FontFamily.GenericSansSerif, 13, FontStyle.Regular, GraphicsUnit.Pixel)
        MarcFont4 = New Font(FontFamily.GenericSansSerif, 15, FontStyle.Regular, GraphicsUnit.Pixel)
        HandyFunctionsObj = New HandyFunctionsclass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        ProcessingObj = New ProcessingClass(Me)
        DC2AIObj = New DC2AIClass(Me)
        EditObj = New EditClass(Me)
        EditObj.Load("editobj.txt")
        Data = DataClass.LoadFromFile(AppPath & scenarioFile)
        SelectX = -1
        SelectY = -1
    End Sub
End Class
