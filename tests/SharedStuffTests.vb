Imports EclipseShared
Imports Xunit

Public Class SharedStuffTests

    <Fact>
    Public Sub GetDocTypeClassifiesByNameInOrder()
        ' GetDocType reads UserChamber, so each chamber case sets it before classifying; the same
        ' hearing-notice name gives the Senate type under "S", the House type under "H" and
        ' "NotValidFile" under Nothing.
        SharedStuff.UserChamber = "S"
        ' A lower-case name gets the same type as its upper-case form.
        Assert.Equal("BillSenate", SharedStuff.GetDocType("sb12.doc"))
        ' The name also begins with a valid bill start, yet the expected result is the more
        ' specific type and not "BillSenate".
        Assert.Equal("StandingCommitteeReportSenate", SharedStuff.GetDocType("SB12 SSCR4.DOC"))
        Assert.Equal("SenFloorAmendment", SharedStuff.GetDocType("SB12 SFA1.DOC"))
        Assert.Equal("Testimony", SharedStuff.GetDocType("SB12_TESTIMONY.PDF"))
        ' A testimony name with an unknown measure start yields this message string, not a type
        ' and not an exception.
        Assert.Equal("Invalid testimony name", SharedStuff.GetDocType("XX TESTIMONY.PDF"))
        Assert.Equal("ReferralSheetHouse", SharedStuff.GetDocType("HREF 3.DOC"))
        Assert.Equal("ResoHouse", SharedStuff.GetDocType("HR3.DOC"))
        Assert.Equal("ConcResoSenate", SharedStuff.GetDocType("SCR5.DOC"))
        Assert.Equal("HearingNoticeSenate", SharedStuff.GetDocType("HEARING_JUD.DOC"))
        SharedStuff.UserChamber = "H"
        Assert.Equal("HearingNoticeHouse", SharedStuff.GetDocType("HEARING_JUD.DOC"))
        SharedStuff.UserChamber = Nothing
        Assert.Equal("NotValidFile", SharedStuff.GetDocType("HEARING_JUD.DOC"))
    End Sub

    <Fact>
    Public Sub GetDocNumTakesEachFamilysNumber()
        Assert.Equal("12", SharedStuff.GetDocNum("SB12.DOC"))
        Assert.Equal("1", SharedStuff.GetDocNum("HCR1_FD.doc"))
        Assert.Equal("123", SharedStuff.GetDocNum("SCR123 FINAL RVS.doc"))
        ' For a committee-report name the number is taken from the report part, its digits up to
        ' the hyphen: "SSCR4109-1415R" gives "4109".
        Assert.Equal("4109", SharedStuff.GetDocNum("SB12 SSCR4109-1415R.doc"))
        Assert.Equal("7", SharedStuff.GetDocNum("HB7 CCR7.doc"))
        ' For a floor amendment the measure's number (12) is returned, not the amendment's (3).
        Assert.Equal("12", SharedStuff.GetDocNum("SB12 SFA3.DOC"))
        ' An unrecognised name throws instead of returning an empty number.
        Assert.Throws(Of InfoSystemException)(Function() SharedStuff.GetDocNum("SAS 1.DOC"))
    End Sub

    <Fact>
    Public Sub TypeAndNumberSplitAMeasureName()
        Assert.Equal("SB", SharedStuff.TypeSplit("SB123"))
        Assert.Equal("123", SharedStuff.NumberSplit("SB123"))
        ' NumberSplit keeps everything after the letters, trailing text included.
        Assert.Equal("12 FD", SharedStuff.NumberSplit("HCR12 FD"))
        ' With no digit to split at, TypeSplit throws IndexOutOfRangeException.
        Assert.Throws(Of IndexOutOfRangeException)(Function() SharedStuff.TypeSplit("XYZ"))
    End Sub

    <Fact>
    Public Sub ValidStartWantsAPrefixThenANumber()
        Assert.True(SharedStuff.ValidStart("SB1234.DOC"))
        Assert.True(SharedStuff.ValidStart("SCR12_TESTIMONY.PDF"))
        Assert.False(SharedStuff.ValidStart("SBX12.DOC"))
        ' A bare prefix and one digit with nothing after them is rejected, though "SB1234.DOC"
        ' passes.
        Assert.False(SharedStuff.ValidStart("SB1"))
        Assert.False(SharedStuff.ValidStart("XX12.DOC"))
    End Sub

End Class
