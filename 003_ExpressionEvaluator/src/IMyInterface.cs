/// <summary>
/// Declares one method that takes a number and a message and returns a string.
/// </summary>
public interface IMyInterface
{
  string MyMethod(int number, string message);
}
