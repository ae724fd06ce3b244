/* Stand-in for the handheld maker's utility library (ipaqutil.dll): only the WLAN radio calls
 * that modHPiPAQ makes, over one radio state (0 off, 1 on) that starts on. */
static int wlan_radio = 1;

int iPAQGetWLANRadioStatus(int *status)
{
    *status = wlan_radio;
    return 1;
}

int iPAQSetWLANRadio(int *status)
{
    wlan_radio = *status;
    return 1;
}
