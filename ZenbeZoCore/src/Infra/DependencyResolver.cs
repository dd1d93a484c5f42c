namespace ZenbeZo.Infra.DependencyInjection;

/// <summary>
/// Base of the COM-visible services of ZenbeZo.Core; their dependencies are handed to their
/// constructors.
/// </summary>
public abstract class DependencyResolver
{
}
