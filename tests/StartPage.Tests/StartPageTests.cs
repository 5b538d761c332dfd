/*
 * Exercises the start-page proxy that forwards commands to its host, and the XML-serialized
 * translation table, using no WPF types. A proxy is built from an unmanaged pointer to a
 * CCommandsToAW that wraps a StartPageHost, so each test takes the address of a local callback.
 * The host records the commands it receives and supplies the registry path the proxy hands back.
 */
using System.IO;
using System.Xml.Serialization;
using PrivoLor;
using Xunit;

// WPF does not run under Mono: these tests keep to what runs without WPF types (the proxy's
// side towards the host, and the translation table).
public unsafe class StartPageProxyTests
{
	static AWStartPageManagerProxy NewProxy(CCommandsToAW* host, int appWindowHandle)
	{
		// fixed pins the string so its char pointer stays valid while the constructor runs; the
		// pointer is only guaranteed valid inside this statement.
		fixed (char* name = "App")
			return new AWStartPageManagerProxy(host, name, appWindowHandle, (int)eLanguageEX.fr_FR);
	}

	[Fact]
	public void StartPageCommandsReachTheHost()
	{
		StartPageHost host = new StartPageHost();
		CCommandsToAW callback = new CCommandsToAW(host);
		// &callback is the address of a stack local, so the proxy must not be used after this
		// method returns; it is disposed at the end.
		AWStartPageManagerProxy proxy = NewProxy(&callback, 0x1234);

		// The manager hands each click to its proxy through the interface.
		IGarroNoStartPageManagerProxy asProxy = proxy;
		asProxy.IssueCommand(eCommandsEX.kOpenFile, @"C:\p\a.dat");
		asProxy.IssueCommand(eCommandsEX.kSysCloseAppCommand, "AltF4");
		// A null data argument reaches the host as an empty string, as the third assertion shows.
		asProxy.IssueCommand(eCommandsEX.kCustom2, null);

		Assert.Equal(3, host.ReceivedCommands.Count);
		Assert.Equal((int)eCommandsEX.kOpenFile, host.ReceivedCommands[0].Code);
		Assert.Equal(@"C:\p\a.dat", host.ReceivedCommands[0].Data);
		Assert.Equal(10, host.ReceivedCommands[1].Code);
		Assert.Equal("AltF4", host.ReceivedCommands[1].Data);
		Assert.Equal(4, host.ReceivedCommands[2].Code);
		Assert.Equal("", host.ReceivedCommands[2].Data);
		proxy.Dispose();
	}

	[Fact]
	public void RegistryPathComesFromTheHostAndStaysWithoutOne()
	{
		StartPageHost host = new StartPageHost();
		host.DisplayStartPageRegistryPath = @"Software\Host\StartPage";
		CCommandsToAW callback = new CCommandsToAW(host);
		string path = "unchanged";
		NewProxy(&callback, 0x1234).GetDisplayStartPageRegistryPath(ref path);
		Assert.Equal(@"Software\Host\StartPage", path);

		path = "unchanged";
		// With a null host pointer, both the path query and a command do nothing: the ref path
		// keeps its value and no exception is raised.
		AWStartPageManagerProxy noHost = NewProxy(null, 0x1234);
		noHost.GetDisplayStartPageRegistryPath(ref path);
		noHost.IssueCommand(eCommandsEX.kNew, "New");
		Assert.Equal("unchanged", path);
	}

	[Fact]
	public void NoHostWindowGivesNoStartPage()
	{
		StartPageHost host = new StartPageHost();
		CCommandsToAW callback = new CCommandsToAW(host);
		// A window handle of 0 yields no manager and a handle of 0, and ResetStartPage and Dispose
		// must still run without one.
		AWStartPageManagerProxy proxy = NewProxy(&callback, 0);
		Assert.Null(proxy.GetStartPageManager());
		Assert.Equal(0, proxy.GetWindowHandle());
		proxy.ResetStartPage();
		proxy.Dispose();
	}
}

public class TranslatorTests
{
	[Fact]
	public void TranslationEntriesReadTheirLanguageColumns()
	{
		string xml = "<Translations><Translation Text=\"New\" en=\"New\" fr=\"Nouveau\" de=\"Neu\" /></Translations>";
		// Deserializing into the attribute-mapped Translator puts the fr and de attributes into Fr
		// and De, and leaves null any language the element does not carry.
		Translator table = (Translator)new XmlSerializer(typeof(Translator)).Deserialize(new StringReader(xml));
		Translation t = Assert.Single(table.Translations);
		Assert.Equal("New", t.Text);
		Assert.Equal("Nouveau", t.Fr);
		Assert.Equal("Neu", t.De);
		Assert.Null(t.Sk);
	}
}
