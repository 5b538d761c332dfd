namespace WelbeRa;

public partial class Watcher
{
	private static bool ParsePipeMessage(string message, out PipeMessage key, out string? value)
	{
		key = PipeMessage.Invalid;
		value = null;
		if (String.IsNullOrEmpty(message))
		{
			return false;
		}

		// Split name and value
		var k = message;
		var eq = message.IndexOf('=');
		if (eq >= 0)
		{
			k = message.Substring(0, eq);
			value = message.Substring(eq + 1);
		}

		// Try to parse the enum from the name
		return Enum.TryParse(k, true, out key);
	}
}
