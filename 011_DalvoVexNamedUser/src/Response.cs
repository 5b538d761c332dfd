/*
 * Untyped result holder that reads as failure, with errorCode -1, until a caller sets it.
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
