using System;
using System.Windows.Forms;
using AxMSFlexGridWizard;
using Xunit;

public class AxSubWizardTests {
    // With no COM the control is never created, so each method must refuse by name rather than
    // call through a null interface.
    [Fact]
    public void EachMethodThrowsNamingItselfWhileTheControlIsNotCreated() {
        var wizard = new AxSubWizard();
        VBA.ErrObject error = null;
        short index = 1;
        var calls = new (string, Action)[] {
            ("DoSort", () => wizard.DoSort()),
            ("DisplayError", () => wizard.DisplayError(ref error)),
            ("IncompleteData", () => wizard.IncompleteData(ref index)),
        };
        foreach (var (name, call) in calls) {
            var ex = Assert.Throws<AxHost.InvalidActiveXStateException>(call);
            Assert.Contains(name, ex.ToString());
        }
    }
}
