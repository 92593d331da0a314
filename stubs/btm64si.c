/* Stand-in for the licence library btm64si.dll: no licence server can be had here,
   so every call refuses (returns FALSE). No setting, key or date passes it. */
int sEnviromentInitialize(const char *id, const char *trialOnly, const char *target, const char *useDay) { return 0; }
int swRegularLicenseCheck2(const char *id) { return 0; }
int sShowCountDownDialog(const char *id, const char *mode) { return 0; }
int sReturnLicenseInfo2(const char *id) { return 0; }
