/* Stand-in for Sweda's SI300.DLL (the SI300 receipt printer's library), built under that name:
   the entry points Sweda/SI300.vb imports and clsSwedaNF calls. The printer is the text file
   Sweda.txt (impressora.h). As with the vendor library, 1 means done. */
#include "impressora.h"

#define MODELO "Sweda"

/* The port where the printer was found: its file. */
const char *SI300_eBuscarPortaVelocidade(void) { return arquivo(MODELO); }

int SI300_fecharPorta(void) { return 1; }

/* The text with its tags; <gui></gui> is the guillotine. */
int SI300_iImprimirTexto(const char *texto, int tamanho)
{
    const char *gui = strstr(texto, "<gui></gui>");
    if (gui) return imprimir(MODELO, texto, gui - texto) && imprimir(MODELO, CORTE, strlen(CORTE));
    return imprimir(MODELO, texto, strlen(texto));
}

int SI300_iImprimirXML(const char *xml, const char *autorizacao, const char *dhRecto, int tpCupom,
                       const char *idToken, const char *csc, int viasEstab, int endereco)
{
    return imprimir_xml(MODELO, xml);
}

int SI300_iImprimirArquivo(const char *caminho) { return imprimir_arquivo(MODELO, caminho); }

int SI300_iAcionarGaveta(void) { return imprimir(MODELO, "[GAVETA]\n", 9); }

/* The drawer's status as a character code: '0', closed. */
int SI300_rStatusGaveta(int *status)
{
    *status = '0';
    return 1;
}
