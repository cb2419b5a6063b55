/* Stand-in for the native Windows DLL DllInscE32 (the state registration check), which these
 * machines don't have. It keeps the DLL's call and return codes but not the 27 states' own rules:
 * one mod-11 check digit for every state.
 *   2: uf is not a state code, or ie is empty or holds a character that is not a digit;
 *   0: the last digit equals the mod-11 check digit of the digits before it (weights 2 to 9 from
 *      the right, then again from 2; a remainder of 0 or 1 gives 0);
 *   1: otherwise. */
#include <string.h>

static const char *ufs[] = {"AC", "AL", "AM", "AP", "BA", "CE", "DF", "ES", "GO", "MA", "MG", "MS", "MT", "PA",
                            "PB", "PE", "PI", "PR", "RJ", "RN", "RO", "RR", "RS", "SC", "SE", "SP", "TO"};

int ConsisteInscricaoEstadual(char *ie, char *uf)
{
    size_t n, i;
    int valida = 0, soma = 0, peso = 2, resto, digito;

    if (ie == NULL || uf == NULL)
        return 2;
    for (i = 0; i < sizeof ufs / sizeof ufs[0]; i++)
        if (strcmp(uf, ufs[i]) == 0)
            valida = 1;
    n = strlen(ie);
    if (!valida || n == 0)
        return 2;
    for (i = 0; i < n; i++)
        if (ie[i] < '0' || ie[i] > '9')
            return 2;
    for (i = n - 1; i > 0; i--) {
        soma += (ie[i - 1] - '0') * peso;
        peso = peso == 9 ? 2 : peso + 1;
    }
    resto = soma % 11;
    digito = resto < 2 ? 0 : 11 - resto;
    return digito == ie[n - 1] - '0' ? 0 : 1;
}
