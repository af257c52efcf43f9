/*
 * Exception with only a message, passed to the base class's one-argument constructor.
 */
namespace TorroBex
{
	public class BindingException : AppFrameException
	{
		public BindingException(string psMessage): base(psMessage)
		{

		}
	}
}
