// Stands in for Telerik WinControls: the enumerations and event arguments the viewer's forms use.
using System;

namespace Telerik.WinControls
{
    public enum ElementVisibility { Visible, Hidden, Collapsed }
    public enum RadMessageIcon { None, Info, Question, Exclamation, Error }
    public enum ClickMode { Release, Press, Hover }
    public enum RadAutoSizeMode { Auto, WrapAroundChildren, FitToAvailableSize }
    public enum RadFitToSizeMode { FitToParentBounds, FitToParentContent, FitToParentPadding }
    public enum RadEasingType { Default, Linear }
    public enum RadDropDownStyle { DropDown, DropDownList }
}

namespace Telerik.WinControls.Enumerations
{
    public enum ToggleState { Off, On, Indeterminate }
    public enum SortStyle { None, Ascending, Descending }
}

namespace Telerik.WinControls.UI
{
    public enum RadDirection { Left, Right, Up, Down }

    /// <summary>Raised by a toggle element after its state has changed.</summary>
    public class StateChangedEventArgs : EventArgs
    {
        public StateChangedEventArgs(Enumerations.ToggleState toggleState) { ToggleState = toggleState; }
        public Enumerations.ToggleState ToggleState { get; }
    }
}

namespace Telerik.WinControls.UI.Data
{
    /// <summary>Raised by a drop-down list after its selected position has changed.</summary>
    public class PositionChangedEventArgs : EventArgs
    {
        public PositionChangedEventArgs(int position) { Position = position; }
        public int Position { get; }
    }
}
