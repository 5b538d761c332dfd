// Stand-in for the client of the named-user sign-in service, which can't be had here. It keeps the user ids and the
// child process ids it is given and answers as the service does when no user has a session: nothing is synchronised.
using System.Collections.Generic;
using System.Threading.Tasks;

namespace WelbeRa
{
	public class NamedUserServiceClient
	{
		private static readonly object clientLock = new object();

		private static NamedUserServiceClient client;

		private readonly HashSet<string> children = new HashSet<string>();

		public string UserId { get; set; }

		public string Sid { get; set; }

		public string Uuid { get; set; }

		/// <summary>The client of this process, created on first use.</summary>
		public static NamedUserServiceClient GetClient()
		{
			lock (clientLock)
			{
				return client ?? (client = new NamedUserServiceClient());
			}
		}

		/// <summary>Drops the client of this process; the next GetClient starts a new one.</summary>
		public static void Destroy()
		{
			lock (clientLock)
			{
				client = null;
			}
		}

		/// <summary>Hands the watcher the children the service knows for the session: with no session, none.</summary>
		public Task<bool> SynchChildren(object watcher)
		{
			return Task.FromResult(false);
		}

		/// <summary>Keeps the given process ids as the children; with no session the service accepts none.</summary>
		public Task<bool> SynchChildren(string[] processIds)
		{
			lock (children)
			{
				children.Clear();
				children.UnionWith(processIds);
			}

			return Task.FromResult(false);
		}

		/// <summary>Drops the process id from the children; with no session the service removes nothing.</summary>
		public Task<bool> RemoveChild(int processId)
		{
			lock (children)
			{
				children.Remove(processId.ToString());
			}

			return Task.FromResult(false);
		}
	}
}
