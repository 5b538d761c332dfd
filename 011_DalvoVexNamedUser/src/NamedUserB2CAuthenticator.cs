/*
 * Sets the base class's clientApp and scopes from a client id, two policy names and one scope.
 */
namespace DalvoVex.NamedUser
{
    public class NamedUserB2CAuthenticator : B2CAuthenticator
    {
        public NamedUserB2CAuthenticator(string clientId, string policy, string resetPasswordPolicy, string scope)
        {
            clientApp = InstanceHolder608.v(clientId, policy);
            InstanceHolder611.v(clientApp, resetPasswordPolicy);
            scopes = new string[] { scope };
        }
    }
}
