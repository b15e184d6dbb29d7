/* Stand-in for gidReg.dll, the licence registration call that turns a registration key into an
 * application id. No licence is issued here: it always refuses and leaves the id buffer as it
 * was. */
short grGetAID(const char *key, const char *registrationKey, char *aid) {
    return -1;
}
