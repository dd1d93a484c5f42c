/// <summary>
/// Four integer constants, numbered 0 to 3, identifying server key sources.
/// </summary>
public static class ServerKeyTypes
{
  public const int HD = 0;
  public const int RegEdit = 1;
  public const int CPU = 2;
  public const int PlacaMae = 3;
}
