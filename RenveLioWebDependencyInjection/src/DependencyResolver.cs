/*
 * Resolves the runtime type of each passed object from ServiceCollection.ServiceInstance and
 * writes the result into that slot of the params array; a null element throws when GetType is
 * called.
 */
namespace RenveLio.Web.DependencyInjection
{
    public class DependencyResolver
    {
        public static void Resolve(params object[] objects)
        {
            var services = ServiceCollection.ServiceInstance;

            for (int i = 0; i < objects.Length; i++)
            {
                var methodInfo = typeof(ServiceCollection).GetMethod(nameof(ServiceCollection.Resolve));
                var nMethod = methodInfo.MakeGenericMethod(objects[i].GetType());
                objects[i] = nMethod.Invoke(services, null);
            }
        }
    }
}
