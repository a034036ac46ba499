// Stand-in for Windows.Foundation (Windows Runtime): the event handler type of the media controls.
namespace Windows.Foundation
{
    public delegate void TypedEventHandler<TSender, TResult>(TSender sender, TResult args);
}
