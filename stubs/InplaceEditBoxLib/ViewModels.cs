// Stand-in for InplaceEditBoxLib (ViewModels.Base.BaseViewModel, ViewModels.EditInPlaceViewModel,
// Events.RequestEditEvent): a view model that raises PropertyChanged and asks the EditBox showing it to start editing.
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace InplaceEditBoxLib.Events
{
    public enum RequestEditEvent
    {
        StartEditMode
    }
}

namespace InplaceEditBoxLib.ViewModels.Base
{
    public class BaseViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public void RaisePropertyChanged([CallerMemberName] string propName = null) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propName));
    }
}

namespace InplaceEditBoxLib.ViewModels
{
    using InplaceEditBoxLib.Events;

    public class EditInPlaceViewModel : Base.BaseViewModel
    {
        // Each EditBox showing this view model listens here and answers whether it acted on the request.
        internal event Func<RequestEditEvent, bool> EditRequested;

        // True when an EditBox showing this view model took up the request.
        public bool RequestEditMode(RequestEditEvent request)
        {
            var handled = false;
            if (EditRequested != null)
                foreach (Func<RequestEditEvent, bool> box in EditRequested.GetInvocationList())
                    handled |= box(request);
            return handled;
        }
    }
}
