// Plain stand-in for PenInputPanelLib, the COM interop assembly of the Windows Tablet PC text input
// panel, which is not available here. It only takes the calls; no panel is shown.
namespace PenInputPanelLib
{
    public enum CorrectionPosition
    {
        CorrectionPosition_Auto = 0
    }

    public class TextInputPanelClass
    {
        public int AttachedEditWindow32 { get; set; }
        public long AttachedEditWindow64 { get; set; }

        public void SetInPlaceVisibility(int visible)
        {
        }

        public void SetInPlacePosition(int xPosition, int yPosition, CorrectionPosition position)
        {
        }
    }
}
