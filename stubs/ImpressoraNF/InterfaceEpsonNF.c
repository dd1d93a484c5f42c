/* Stand-in for Epson's InterfaceEpsonNF.dll (the Epson receipt printer's library), built under
   that name: the entry points mdlEpsonNF.vb declares and its SAT receipt worker calls. The
   printer is the text file Epson.txt (impressora.h); 1 means done. */
#include "impressora.h"

#define MODELO "Epson"

int IniciaPorta(const char *porta) { return arquivo(MODELO) != NULL; }

int FechaPorta(void) { return 1; }

/* The CF-e SAT sale, from the XML file given. */
int EPSON_SAT_Imprimir(const char *xml, const char *tipo) { return imprimir_xml(MODELO, xml); }

/* The CF-e SAT cancellation, from the XML file given. */
int EPSON_SAT_Imprimir_Cancelamento(const char *xml, const char *qrCodeVenda, const char *teste)
{
    return imprimir_xml(MODELO, xml);
}
