/*
 * Checks the resource plan and the GUI and colour helpers. The planning test works against a
 * service database that the "engine" collection shares through its fixture: it inserts an
 * assignment and an absence through the fixture, rebuilds a plan, and reads back the per-day and
 * total availability of an overlapping assessment. The helper tests call static functions directly
 * and need no fixture.
 */
using System;
using System.Collections.Generic;
using AMEngine;
using AMEngine.Helper;
using auditDAO.Records;
using Xunit;

/// <summary>
/// The resource plan of the users dialog (frmEditVariableUsersDialog) against the service's
/// absences and assessment users.
/// </summary>
[Collection("engine")]
public class PlanningTests
{
    private readonly EngineFixture moFixture;
    private readonly Engine moEngine;

    /// <summary>
    /// xUnit constructs this class for every test, so each test gets its own engine from NewEngine,
    /// while the fixture and its database stay shared across the collection.
    /// </summary>
    public PlanningTests(EngineFixture poFixture)
    {
        moFixture = poFixture;
        moEngine = poFixture.NewEngine("TESTER");
    }

    [Fact]
    public void Rebuild_SubtractsAnAbsenceOfAnOverlappingAssessment_OutsideTheCurrentOne()
    {
        UsersRecord loTester = moEngine.DAOReadUser("tester");
        // This dictionary is what Rebuild receives as its users. The copy fixes daily working
        // hours at 8, which is the factor in the expected total, whatever the stored user holds.
        var loUsers = new Dictionary<Guid, UsersRecord> { { loTester.ID, new UsersRecord { ID = loTester.ID, Name = loTester.Name, DailyWorkingHours = 8 } } };
        var loCurrent = new AssessmentsRecord { ID = Guid.NewGuid(), Name = "Prüfung März", StartDate = new DateTime(2031, 3, 3), EndDate = new DateTime(2031, 3, 7) };
        var loOther = new AssessmentsRecord { ID = Guid.NewGuid(), Name = "Prüfung Folge", StartDate = new DateTime(2031, 3, 5), EndDate = new DateTime(2031, 3, 14), State = AssessmentsRecord.AssessmentState.Activated };
        moFixture.Insert(new AssessmentUserRecord { ID = Guid.NewGuid(), idAssessment = loOther.ID, idUser = loTester.ID, PredictedEffort = 10, UserIsActive = true });
        // Day 71 of 2031 is 12 March, the same day as AbsenceDate. It lies inside the other
        // assessment (5 to 14 March) but after the current one ends on 7 March.
        moFixture.Insert(new UserAbsencesRecord { ID = Guid.NewGuid(), UserID = loTester.ID, Year = 2031, DayOfYear = 71, Hours = 8, AbsenceDate = new DateTime(2031, 3, 12) });

        var loPlan = new Planning.AssessmentPlan();
        loPlan.Rebuild(loCurrent, new List<AssessmentUserRecord> { new AssessmentUserRecord { idAssessment = loCurrent.ID, idUser = loTester.ID, UserIsActive = true } },
                       loUsers, moEngine, new List<AssessmentsRecord> { loOther });

        Planning.AssessmentUser loUser = Assert.Single(Assert.Single(loPlan.OverlappingAssessments).Users);
        // The absent day is expected to show zero hours.
        Assert.Equal(0, loUser.DailyAvailability[new DateTime(2031, 3, 12)]);
        // The expected 56 hours match the eight weekdays from 5 to 14 March 2031, less the absent
        // 12th, at 8 hours each: 7 × 8.
        Assert.Equal(7 * 8, loUser.TotalAvailability);
    }
}

/// <summary>
/// The GUI and colour helpers that the manager's windows call.
/// </summary>
public class HelperFunctionTests
{
    [Fact]
    public void FindFocussedControl_ReturnsThePlainControlFocusedInASplitContainer()
    {
        using (var loSplit = new System.Windows.Forms.SplitContainer())
        {
            var loText = new System.Windows.Forms.TextBox();
            loSplit.Panel1.Controls.Add(loText);
            loSplit.ActiveControl = loText;
            // The focused text box itself is expected, not the split container or the panel that
            // holds it.
            Assert.Same(loText, GUIFunctions.FindFocussedControl(loSplit));
        }
    }

    [Fact]
    public void ColorFromAHSL_GivesFullRedForHueZero()
    {
        // With full saturation and lightness 0.5, hue 0 is pure red: 255, 0, 0 at full alpha.
        Assert.Equal(System.Drawing.Color.FromArgb(255, 255, 0, 0), ColorFunctions.ColorFromAHSL(255, 0, 1, 0.5));
    }

    [Fact]
    public void ColorFromAHSL_GivesYellowGreenForHue90Degrees()
    {
        // At hue 90, red falls to half of 255, which is 127.5; the expected 128 rounds it up, and
        // green stays at 255.
        Assert.Equal(System.Drawing.Color.FromArgb(255, 128, 255, 0), ColorFunctions.ColorFromAHSL(255, 90, 1, 0.5));
    }
}
