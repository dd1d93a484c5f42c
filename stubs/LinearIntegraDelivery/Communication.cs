// Stand-in for LinearIntegraDelivery.dll (the maker's integration with the iPão and SuperOn
// delivery apps), which is not in the repo. The monitor's delivery jobs load it by file from their
// own folder and call UpdateOrders; this plain stand-in lets them run: it only records when the
// orders were last asked for (no app is called, no order is imported).
using System;

namespace LinearIntegraDelivery.iPao
{
    public class Communication
    {
        public static DateTime? UltimaAtualizacao { get; private set; }

        public void UpdateOrders() { UltimaAtualizacao = DateTime.Now; }
    }
}

namespace LinearIntegraDelivery.SuperOn
{
    public class Communication
    {
        public static DateTime? UltimaAtualizacao { get; private set; }

        public void UpdateOrders() { UltimaAtualizacao = DateTime.Now; }
    }
}
