namespace WelbeRa;

public static class Program
{
	/// <summary>
	/// /reloader: prints the logon parameters (user id, sid and uuid) that the watcher reads.
	/// Otherwise runs the watcher (its constructor does the Init) until Ctrl+C.
	/// </summary>
	public static async Task Main(string[] args)
	{
		if (args.Contains("/reloader", StringComparer.OrdinalIgnoreCase))
		{
			var client = NamedUserServiceClient.GetClient();
			Console.WriteLine($"{client.UserId};{client.Sid};{client.Uuid}");
			return;
		}

		await new Watcher().ExecuteAsync();
	}
}
