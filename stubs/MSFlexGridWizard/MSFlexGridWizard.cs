// Stand-in for the interop types of the MSFlexGridWizard ActiveX control and of VBA's ErrObject,
// which no registry serves: only the members that AxSubWizard calls. There is no COM here, so no
// class implements _SubWizard and the control is never created.
namespace MSFlexGridWizard {
    /// <summary>The control's default interface.</summary>
    public interface _SubWizard {
        void DoSort();
        void DisplayError(ref VBA.ErrObject oError);
        void IncompleteData(ref short nIndex);
    }

    /// <summary>The control's event interface; AxSubWizardEventMulticaster implements it.</summary>
    public interface __SubWizard {
    }
}

namespace VBA {
    /// <summary>VBA's error object, passed along only.</summary>
    public interface ErrObject {
    }
}
