/*
 * Supplies string marshaling helpers: a context that disposes each IDisposable in its cleanup
 * list, and handles that own native memory. UnmanagedStringHandle copies a managed string into
 * unmanaged UTF-16 memory and writes its address to the caller's pointer slot. Its Dispose or
 * finalizer frees that memory.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace msclr.interop
{
	internal class context_node_base
	{
		public context_node_base()
		{
		}
		public static bool _Needs_Context = true;
	}

	internal class marshal_context : IDisposable
	{
		public marshal_context()
		{
		}

		internal readonly LinkedList<Object> _clean_up_list = new LinkedList<Object>();

		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Entries are disposed in list order; entries that are not IDisposable are
				// skipped.
				foreach (Object o in _clean_up_list)
				{
					IDisposable d = o as IDisposable;
					if (d != null)
					{
						d.Dispose();
					}
				}
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		public class CleanUpScope
		{
			public CleanUpScope()
			{
			}
		}
	}

	internal unsafe class NativeBufferHandle : context_node_base, IDisposable
	{
		private sbyte* _ptr;

		~NativeBufferHandle()
		{
			Dispose(false);
		}

		protected virtual void Dispose(bool disposing)
		{
			// Passes _ptr to FreeNativeBuffer on both the Dispose path and the finalizer path.
			NativeMethods.FreeNativeBuffer((void*)_ptr);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}

	internal unsafe class UnmanagedStringHandle : context_node_base, IDisposable
	{
		public UnmanagedStringHandle(char** _to_object, String _from_object)
		{
			// StringToHGlobalUni returns IntPtr.Zero for a null string, so the caller's pointer
			// becomes null. After Dispose, the pointer written below no longer points to valid
			// memory.
			IntPtr __native_string = Marshal.StringToHGlobalUni(_from_object);
			_ip = __native_string;
			(*_to_object) = (char*)_ip.ToPointer();
		}

		~UnmanagedStringHandle()
		{
			Dispose(false);
		}

		protected virtual void Dispose(bool disposing)
		{
			// A zero pointer, as produced by a null string, is never passed to FreeHGlobal.
			if (_ip != IntPtr.Zero)
			{
				Marshal.FreeHGlobal(_ip);
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private IntPtr _ip;
	}
}
