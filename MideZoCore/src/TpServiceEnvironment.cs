/// <summary>
/// Service environment selector with Production as 0 and Test as 1.
/// </summary>
public enum TpServiceEnvironment
{
  Production = 0,
  Test = 1
}
