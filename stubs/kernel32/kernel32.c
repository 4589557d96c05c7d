/* Stand-in for kernel32's GetPrivateProfileString under Mono (built as libkernel32.so beside
   SolreTra.exe): reads "key=value" from "[section]" of an ini file; backslashes in the path are
   separators, as on Windows, and section and key ignore case. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *apara(char *s)
{
    char *fim;
    while (isspace((unsigned char)*s)) s++;
    fim = s + strlen(s);
    while (fim > s && isspace((unsigned char)fim[-1])) *--fim = 0;
    return s;
}

int GetPrivateProfileString(const char *secao, const char *chave, const char *padrao,
                            char *retorno, int tamanho, const char *arquivo)
{
    char caminho[4096], linha[4096], *p, *igual;
    const char *valor = padrao ? padrao : "";
    int na_secao = 0;
    FILE *f;

    snprintf(caminho, sizeof caminho, "%s", arquivo);
    for (p = caminho; *p; p++) if (*p == '\\') *p = '/';

    if ((f = fopen(caminho, "r")) != NULL) {
        while (fgets(linha, sizeof linha, f)) {
            p = apara(linha);
            if (*p == '[') {
                if ((igual = strchr(p, ']')) != NULL) *igual = 0;
                na_secao = strcasecmp(apara(p + 1), secao) == 0;
            } else if (na_secao && (igual = strchr(p, '=')) != NULL) {
                *igual = 0;
                if (strcasecmp(apara(p), chave) == 0) { valor = apara(igual + 1); break; }
            }
        }
        fclose(f);
    }
    if (tamanho <= 0) return 0;
    snprintf(retorno, tamanho, "%s", valor);
    return (int)strlen(retorno);
}
