Imports EVTAVO

Public Class RoboHoleLimitPolicyTests
    <Fact>
    Public Sub SavedValuesAreClampedToTheirLimitsAndReadBack()
        Try
            ' 12 lies above AutoTapDepthFactor's limit and reads back as 10. 0.2 lies under
            ' AutoDowelDepthFactor's and reads back as 0.5. 2.2 is inside its range and stays.
            RoboHoleLimitPolicy.SaveValues(New Dictionary(Of String, Double) From {
                {"AutoTapDepthFactor", 12.0},
                {"AutoDowelDepthFactor", 0.2},
                {"JoinScrewMinEngagementD", 2.2}})
            ' Reloading makes the assertions read the stored values rather than ones kept in
            ' memory.
            RoboHoleLimitPolicy.Reload()
            Assert.Equal(10.0, RoboHoleLimitPolicy.GetDouble("AutoTapDepthFactor"))
            Assert.Equal(0.5, RoboHoleLimitPolicy.GetDouble("AutoDowelDepthFactor"))
            Assert.Equal(2.2, RoboHoleLimitPolicy.GetDouble("JoinScrewMinEngagementD"))
            ' An unknown key reads as 0.0 instead of throwing.
            Assert.Equal(0.0, RoboHoleLimitPolicy.GetDouble("NoSuchKey"))
        Finally
            ' Resetting in Finally keeps these stored values from reaching other tests.
            RoboHoleLimitPolicy.ResetToDefaults()
        End Try
    End Sub
End Class
