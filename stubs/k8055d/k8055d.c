/*
 * Stand-in for k8055d.dll, the driver library of the K8055 USB I/O card (a device not to be had
 * here). Mono loads it as libk8055d.so through LD_LIBRARY_PATH. It holds only the functions that
 * class K8055 calls and keeps one card in memory:
 * - OpenDevice(address) answers the address when K8055_CARDS (for example "0" or "0,2") lists
 *   it, else -1; the other calls act on the card only while it is open.
 * - 8 digital outputs, 2 analog outputs (0..255), 2 counters. The inputs are wired to the
 *   outputs: digital inputs 1..5 read digital outputs 1..5, analog inputs 1 and 2 read analog
 *   outputs 1 and 2, counters 1 and 2 count the rising edges of digital inputs 1 and 2.
 * - After each call that changes an output, one line on standard error shows the outputs.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static int opened = -1;
static int digital[9];
static int analog[3];
static int counter[3];
static int debounce[3];

static void show(void)
{
    int i;
    if (opened < 0)
        return;
    fprintf(stderr, "k8055 stand-in: digital ");
    for (i = 1; i <= 8; i++)
        fputc(digital[i] ? '1' : '0', stderr);
    fprintf(stderr, " analog %d %d\n", analog[1], analog[2]);
}

static void setDigital(int channel, int value)
{
    if (opened < 0 || channel < 1 || channel > 8)
        return;
    if (channel <= 2 && value && !digital[channel])
        counter[channel]++;
    digital[channel] = value;
}

static void setAnalog(int channel, int value)
{
    if (opened >= 0 && channel >= 1 && channel <= 2)
        analog[channel] = value < 0 ? 0 : value > 255 ? 255 : value;
}

int OpenDevice(int address)
{
    char list[256];
    char *item;
    const char *cards = getenv("K8055_CARDS");
    if (cards == NULL)
        return -1;
    strncpy(list, cards, sizeof list - 1);
    list[sizeof list - 1] = '\0';
    for (item = strtok(list, ", "); item != NULL; item = strtok(NULL, ", "))
        if (atoi(item) == address && address >= 0 && address <= 3)
            return opened = address;
    return -1;
}

void CloseDevice(void) { opened = -1; }
int Version(void) { return opened < 0 ? -1 : 1; }

int ReadAnalogChannel(int channel)
{
    return opened >= 0 && channel >= 1 && channel <= 2 ? analog[channel] : 0;
}

void ReadAllAnalog(int *data1, int *data2)
{
    *data1 = ReadAnalogChannel(1);
    *data2 = ReadAnalogChannel(2);
}

void OutputAnalogChannel(int channel, int data) { setAnalog(channel, data); show(); }
void OutputAllAnalog(int data1, int data2) { setAnalog(1, data1); setAnalog(2, data2); show(); }
void ClearAnalogChannel(int channel) { setAnalog(channel, 0); show(); }
void SetAnalogChannel(int channel) { setAnalog(channel, 255); show(); }
void ClearAllAnalog(void) { setAnalog(1, 0); setAnalog(2, 0); show(); }
void SetAllAnalog(void) { setAnalog(1, 255); setAnalog(2, 255); show(); }

void ClearDigitalChannel(int channel) { setDigital(channel, 0); show(); }
void SetDigitalChannel(int channel) { setDigital(channel, 1); show(); }

void ClearAllDigital(void)
{
    int i;
    for (i = 1; i <= 8; i++)
        setDigital(i, 0);
    show();
}

void SetAllDigital(void)
{
    int i;
    for (i = 1; i <= 8; i++)
        setDigital(i, 1);
    show();
}

int ReadDigitalChannel(int channel)
{
    return opened >= 0 && channel >= 1 && channel <= 5 && digital[channel];
}

int ReadAllDigital(void)
{
    int i, all = 0;
    for (i = 1; i <= 5; i++)
        if (ReadDigitalChannel(i))
            all |= 1 << (i - 1);
    return all;
}

int ReadCounter(int counterNr)
{
    return opened >= 0 && counterNr >= 1 && counterNr <= 2 ? counter[counterNr] : 0;
}

void ResetCounter(int counterNr)
{
    if (opened >= 0 && counterNr >= 1 && counterNr <= 2)
        counter[counterNr] = 0;
}

void SetCounterDebounceTime(int counterNr, int debounceTime)
{
    if (opened >= 0 && counterNr >= 1 && counterNr <= 2)
        debounce[counterNr] = debounceTime;
}
