/* PesqMeasurements.c - stand-in for PesqMeasurements.dll, the PESQ engine the MT8855 library
 * calls. It is not the real engine and holds no PESQ algorithm: it is written only from the
 * library's declarations (PESQApi.vb). It answers the version call and checks the arguments of
 * the run call the way the library's error constants describe; as it can score nothing, a
 * run with valid arguments ends with the bare engine error PESQ_ERR and zero scores. */
#include <stdint.h>
#include <string.h>

#define API __attribute__((visibility("default")))

#define PESQ_ERR 16843008                   /* engine errors are this base plus a low code */
#define PE_INSUFFICIENT_DATA 1
#define PE_INVALID_SAMPLE_RATE 17
#define PE_INVALID_MODEL 18
#define PE_FILE_OPEN_READ_ERROR 145

#define SET(p, v) do { if (p) *(p) = (v); } while (0)

API void GetDllVersion(char *version)
{
    if (version) {
        memset(version, 0, 19);
        strncpy(version, "1.0.0 stand-in", 18);
    }
}

/* Sample counts of 0 mean the arrays carry file paths, which the stand-in does not read. */
API void PesqToolRun(const float *refData, int32_t refN, const float *degData, int32_t degN,
                     int32_t fs, int32_t model, int32_t *errorFlag, float *pesqScore, float *pesqLQ,
                     float *pesqIe, void *params, float *pesqP862_2, float *pesqP862_1, int32_t *numUtterances,
                     int32_t lockNumber)
{
    int32_t e = PESQ_ERR;
    if (fs != 8000 && fs != 16000)
        e = PESQ_ERR + PE_INVALID_SAMPLE_RATE;
    else if (model < 0 || model > 1)
        e = PESQ_ERR + PE_INVALID_MODEL;
    else if (refN == 0 || degN == 0)
        e = PESQ_ERR + PE_FILE_OPEN_READ_ERROR;
    else if (refN < fs / 4 || degN < fs / 4)
        e = PESQ_ERR + PE_INSUFFICIENT_DATA;
    SET(errorFlag, e);
    SET(pesqScore, 0);
    SET(pesqLQ, 0);
    SET(pesqIe, 0);
    SET(pesqP862_2, 0);
    SET(pesqP862_1, 0);
    SET(numUtterances, 0);
}
