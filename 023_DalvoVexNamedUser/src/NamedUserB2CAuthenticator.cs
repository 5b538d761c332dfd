namespace DalvoVex.NamedUser
{
	public class NamedUserB2CAuthenticator : B2CAuthenticator
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="NamedUserB2CAuthenticator"/> class.
		/// </summary>
		/// <param name="clientId">The client id.</param>
		/// <param name="policy">The policy.</param>
		/// <param name="resetPasswordPolicy">The reset password policy.</param>
		/// <param name="scope">The scope.</param>
		public NamedUserB2CAuthenticator(string clientId, string policy, string resetPasswordPolicy, string scope)
		{
			// The reset-password policy is registered on the same client app, so it must be
			// created first.
			clientApp = CreateClientApplication(clientId, policy);
			RegisterResetPasswordPolicy(clientApp, resetPasswordPolicy);
			scopes = new string[1] { scope };
		}
	}
}
