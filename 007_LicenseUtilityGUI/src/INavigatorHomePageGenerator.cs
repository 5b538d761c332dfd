/*
 * Contract for building the navigator's home page from the shared navigator context.
 */
namespace LicenseUtility.GUI
{
    public interface INavigatorHomePageGenerator
    {
        NavigatorPageDataContext GenerateHomePage(NavigatorDataContext navigatorDataContext);
    }
}
