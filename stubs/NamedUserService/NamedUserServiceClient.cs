// Stand-in for the client of the named-user sign-in service, which can't be had here. It keeps the user ids it is given
// and answers as the service does when no user has a session: nothing is synchronised.
using System.Threading.Tasks;

namespace WelbeRa
{
	public class NamedUserServiceClient
	{
		private static readonly object clientLock = new object();

		private static NamedUserServiceClient client;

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

		/// <summary>With no session the service accepts none of the given process ids.</summary>
		public Task<bool> SynchChildren(string[] processIds)
		{
			return Task.FromResult(false);
		}

		/// <summary>With no session the service removes nothing.</summary>
		public Task<bool> RemoveChild(int processId)
		{
			return Task.FromResult(false);
		}
	}
}
