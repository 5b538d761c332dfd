/*
 * Result holder whose defaults mean failure: success false, errorCode -1, empty message.
 */
namespace DalvoVex.NamedUser
{
	public class Response
	{
		public bool success = false;

		public object data;

		public int errorCode = -1;

		public string errorMessage = string.Empty;
	}
}
