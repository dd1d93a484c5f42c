/* Shared by the native printer stand-ins of this folder (SI300.c, InterfaceEpsonNF.c). As in
   ImpressoraVirtual.cs, each printer is a text file, <folder>/<model>.txt, that receives what
   would be printed; the folder is the environment variable IMPRESSORA_NF_DIR, else "impressora"
   beside this library (the build puts it beside the program). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <libgen.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define CORTE "\n----- corte -----\n"

static char arquivo_impressora[4096];

static const char *arquivo(const char *modelo)
{
    char pasta[4096], lib[4096];
    Dl_info info;
    const char *env = getenv("IMPRESSORA_NF_DIR");
    if (env && *env)
        snprintf(pasta, sizeof pasta, "%s", env);
    else {
        dladdr((void *)arquivo, &info);
        snprintf(lib, sizeof lib, "%s", info.dli_fname);
        snprintf(pasta, sizeof pasta, "%s/impressora", dirname(lib));
    }
    mkdir(pasta, 0777);
    snprintf(arquivo_impressora, sizeof arquivo_impressora, "%s/%s.txt", pasta, modelo);
    return arquivo_impressora;
}

static int imprimir(const char *modelo, const char *texto, size_t n)
{
    FILE *f = fopen(arquivo(modelo), "ab");
    if (!f) return 0;
    fwrite(texto, 1, n, f);
    fclose(f);
    return 1;
}

/* A file the till names with a Windows path (folder\x.xml), written through Mono's MONO_IOMAP,
   which turns the backslashes. */
static char *ler(const char *caminho)
{
    char local[4096], *c, *texto;
    long n;
    FILE *f;
    snprintf(local, sizeof local, "%s", caminho);
    for (c = local; *c; c++) if (*c == '\\') *c = '/';
    if (!(f = fopen(local, "rb"))) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    texto = calloc(n + 1, 1);
    fread(texto, 1, n, f);
    fclose(f);
    return texto;
}

static int imprimir_arquivo(const char *modelo, const char *caminho)
{
    char *texto = ler(caminho);
    int r = texto && imprimir(modelo, texto, strlen(texto));
    free(texto);
    return r;
}

/* An XML receipt: each element that holds text, as "name: text", leaving out the signature;
   then the cut. */
static int imprimir_xml(const char *modelo, const char *caminho)
{
    char *xml = ler(caminho), *p, *nome, *texto, *fim;
    FILE *f;
    if (!xml || !(f = fopen(arquivo(modelo), "ab"))) { free(xml); return 0; }
    for (p = xml; (p = strchr(p, '<')); p++) {
        if (!strncmp(p, "<Signature", 10) && (fim = strstr(p, "</Signature>"))) { p = fim; continue; }
        nome = p + 1;
        if (*nome == '/' || *nome == '?' || *nome == '!' || !(texto = strchr(p, '>')) || texto[-1] == '/') continue;
        texto++;
        if (!strncmp(texto, "<![CDATA[", 9)) fim = strstr(texto += 9, "]]>");
        else fim = (fim = strchr(texto, '<')) && fim[1] == '/' ? fim : NULL;
        if (fim && fim > texto)
            fprintf(f, "%.*s: %.*s\n", (int)strcspn(nome, " />"), nome, (int)(fim - texto), texto);
    }
    fputs(CORTE, f);
    fclose(f);
    free(xml);
    return 1;
}
