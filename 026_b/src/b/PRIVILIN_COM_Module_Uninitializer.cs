/*
 * Provides a 4-byte opaque window handle struct and a process-wide stack of cleanup handlers. The
 * handlers run when the AppDomain unloads or the process exits. A static constructor creates the
 * lock and the single instance, and that instance subscribes one method to both events. AddHandler
 * pushes handlers under the lock, and the unload method calls each one in turn while holding the
 * same lock.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

// CCommandsToAW is the native host's type (stubs/StartPageHost).

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HWND__
{
	private int value;
}

namespace b
{
	/// <summary>
	/// Because this derives from Stack, enumeration is last-in first-out, so the most recently
	/// added handler runs first.
	/// </summary>
	internal class ModuleUninitializer : Stack
	{
		[SecuritySafeCritical]
		internal void AddHandler(EventHandler handler)
		{
			bool flag = false;
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
				RuntimeHelpers.PrepareConstrainedRegions();
				// The ref flag becomes true only once the lock is held, so the finally block exits
				// only a lock that was actually taken.
				Monitor.Enter(@lock, ref flag);
				// The handler is prepared while it is being added, so it can run during unload
				// without being prepared then.
				RuntimeHelpers.PrepareDelegate(handler);
				this.Push(handler);
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(@lock);
				}
			}
		}

		[SecurityCritical]
		static ModuleUninitializer()
		{
			@lock = new Object();
			_ModuleUninitializer = new ModuleUninitializer();
		}

		private static Object @lock;

		internal static ModuleUninitializer _ModuleUninitializer;

		[SecuritySafeCritical]
		private ModuleUninitializer()
		{
			EventHandler value = new EventHandler(SingletonDomainUnload);
			AppDomain.CurrentDomain.DomainUnload += value;
			// The same handler is attached to both events, so if both events fire, every stored
			// handler runs again.
			AppDomain.CurrentDomain.ProcessExit += value;
		}

		[SecurityCritical]
		[PrePrepareMethod]
		private void SingletonDomainUnload(Object source, EventArgs arguments)
		{
			bool flag = false;
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
				RuntimeHelpers.PrepareConstrainedRegions();
				Monitor.Enter(@lock, ref flag);
				// The handlers stay on the stack after they run; nothing is popped.
				IEnumerator enumerator = this.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						((EventHandler)enumerator.Current)(source, arguments);
					}
				}
				finally
				{
					IDisposable disposable = enumerator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(@lock);
				}
			}
		}
	}
}
