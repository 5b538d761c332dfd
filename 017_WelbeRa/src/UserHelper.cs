namespace WelbeRa;

public static class UserHelper
{
	/// <summary>
	/// The name of the user this process (and so its terminal-services session) runs for.
	/// </summary>
	public static string VscGetCurrentTermServUsername() => Environment.UserName;
}
