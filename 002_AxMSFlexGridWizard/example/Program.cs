using System;
using System.Windows.Forms;
using AxMSFlexGridWizard;

// Does what a host program does: puts an AxSubWizard on a form and calls its methods. There is no
// COM here, so the ActiveX control is never created and each call ends in
// InvalidActiveXStateException, which is printed.
static class Program {
    [STAThread]
    static void Main() {
        using (var form = new Form()) {
            var wizard = new AxSubWizard();
            form.Controls.Add(wizard);
            form.CreateControl();
            Call("DoSort", () => wizard.DoSort());
            Call("DisplayError", () => { VBA.ErrObject error = null; wizard.DisplayError(ref error); });
            Call("IncompleteData", () => { short index = 1; wizard.IncompleteData(ref index); });
        }
    }

    static void Call(string name, Action call) {
        try {
            call();
            Console.WriteLine(name + ": done");
        } catch (AxHost.InvalidActiveXStateException ex) {
            Console.WriteLine(name + ": " + ex.GetType().Name + ", " + ex);
        }
    }
}
