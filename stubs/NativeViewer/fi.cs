// Stand-in for the native viewer object type `fi` that part 033 holds as `fi*` (p_webgl2).
// Like the native class it has no fields (size 1, matching the wrapper's operator delete of 1 byte);
// the viewer state sits in a managed NativeViewer.Viewer found by the block's address.
public struct fi
{
}
