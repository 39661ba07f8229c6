Imports EclipseShared
Imports LegislativeDocs

''' <summary>
''' Files the document named on the command line, a file already in TempCopyArea, through the
''' document object that its type names, and prints what File returned.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        ' With no argument, args(0) throws IndexOutOfRangeException, so the name must be passed as
        ' the first argument; it both names the file and, through GetDocType, picks the object.
        Dim name As String = args(0)
        Dim document As LegislativeDocument

        ' Several types share one object, so ActionSheetSenate and ActionSheetHouse both give an
        ' ActionSheetObj; only the floor action object is given a title, description and date
        ' here, taken from the name and the current time.
        Select Case SharedStuff.GetDocType(name)
            Case "ActionSheetSenate", "ActionSheetHouse"
                document = New ActionSheetObj
            Case "AttendanceHouse"
                document = New AttendanceObj
            Case "FloorActionSenate"
                document = New FloorActionObj With {.Title = name, .Description = name, .FlrActionDate = Now}
            Case "SenFloorAmendment", "HseFloorAmendment"
                document = New FloorAmendmentObj
            Case "OrderOfTheDayHouse", "OrderOfTheDaySenate"
                document = New OdObj
            Case "ProposedDraft"
                document = New ProposedDraftObj
            Case "ReferralSheetHouse", "ReferralSheetSenate"
                document = New ReferralSheetObj
            Case "SpecialCommitteeReport"
                document = New SplCommRptObj
            Case "JudiciaryCommunication", "MiscCommunication", "DepartmentalCommunication"
                document = New JcMcDcObj
            Case Else
                ' GetDocType is called a second time only to word the message, and nothing is
                ' filed.
                Console.WriteLine(name & ": no document object files a " & SharedStuff.GetDocType(name))
                Return 1
        End Select

        ' Set once here for whichever object was chosen, before File is called.
        document.InternalName = name
        Console.WriteLine(name & " filed: " & document.File())
        ' The exit code is 0 whatever File returned; its result is only printed.
        Return 0
    End Function

End Module
