/*
 * Declares a single callback that receives one string message.
 */
namespace processing.app.debug
{
	public interface MessageConsumer
	{
		void message(string s);

	}
}
