/*
 * Stand-in for Propellent.dll, the Windows loader library that PropLib wraps, and for the
 * Propeller chip on a serial port; neither can be had on this machine. Built by Propellent.targets
 * as Propellent.dll.so, which .NET loads for DllImport("Propellent.dll").
 *
 * The folder "ports" in the current directory stands for the serial ports: an entry COM<n>
 * (n from 0 to 255) is a port that exists, and a COM<n> folder holding a file "version" has a
 * chip of that version attached. A download writes the image to "ram" and/or "eeprom" there.
 * Only the entry points that PropLib's public members call are here.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <unistd.h>

static unsigned char reset_signal;
static unsigned int search_method;
static char *search_rules;

static void set_rules(const char *rules)
{
    free(search_rules);
    search_rules = strdup(rules ? rules : "");
}

void InitPropellent(void *win_handle, int store_prefs, void *prefs)
{
    reset_signal = 0;
    search_method = 0;
    set_rules("");
}

void FinalizePropellent(void) {}

unsigned char GetResetSignal(void) { return reset_signal; }
void SetResetSignal(unsigned char value) { reset_signal = value; }
unsigned int GetSerialSearchMethod(void) { return search_method; }
void SetSerialSearchMethod(unsigned int value) { search_method = value; }
char *GetSerialSearchRules(void) { return strdup(search_rules); }
void SetSerialSearchRules(const char *value) { set_rules(value); }

static int add_port(int *ports, int count, int port)
{
    for (int i = 0; i < count; i++)
        if (ports[i] == port) return count;
    ports[count] = port;
    return count + 1;
}

/* Fills ports with the port numbers to list, in order; returns how many. */
static int list_ports(int scannable, int ports[256])
{
    int count = 0;
    if (scannable && search_method == 2) {
        int prev = -1, dash = 0;
        for (const char *p = search_rules; *p; ) {
            if (!isdigit((unsigned char)*p)) {
                if (*p++ == '-') dash = 1;
                continue;
            }
            int n = 0;
            for (; isdigit((unsigned char)*p); p++)
                if (n < 256) n = n * 10 + (*p - '0');
            if (n >= 256) {
                prev = -1;
            } else {
                int step = n >= prev ? 1 : -1;
                for (int i = dash && prev >= 0 ? prev + step : n; i != n + step; i += step)
                    count = add_port(ports, count, i);
                prev = n;
            }
            dash = 0;
        }
        return count;
    }
    char path[32];
    for (int n = 0; n < 256; n++) {
        snprintf(path, sizeof path, "ports/COM%d", n);
        if (access(path, F_OK) == 0) ports[count++] = n;
    }
    return count;
}

char *GetPorts(int scannable)
{
    int ports[256], count = list_ports(scannable, ports);
    char *text = malloc(count * 8 + 1), *end = text;
    *text = 0;
    for (int i = 0; i < count; i++)
        end += sprintf(end, "%sCOM%d", i ? "," : "", ports[i]);
    return text;
}

/* The first scannable port with a chip; -1 when none answers. */
static int find_chip(unsigned int *version)
{
    int ports[256], count = list_ports(1, ports);
    char path[40];
    for (int i = 0; i < count; i++) {
        snprintf(path, sizeof path, "ports/COM%d/version", ports[i]);
        FILE *f = fopen(path, "r");
        if (!f) continue;
        int found = fscanf(f, "%u", version) == 1;
        fclose(f);
        if (found) return ports[i];
    }
    return -1;
}

unsigned int GetPropellerVersion(void)
{
    unsigned int version;
    int port = find_chip(&version);
    return port < 0 ? 0 : ((unsigned int)port << 16) | version;
}

static void write_image(int port, const char *name, const char *data, long size)
{
    char path[40];
    snprintf(path, sizeof path, "ports/COM%d/%s", port, name);
    FILE *f = fopen(path, "wb");
    if (!f) { perror(path); return; }
    fwrite(data, 1, size, f);
    fclose(f);
}

void DownloadToPropeller(const char *filename, unsigned char command)
{
    unsigned int version;
    int port = find_chip(&version);
    if (port < 0) { fprintf(stderr, "No Propeller chip found.\n"); return; }
    FILE *f = fopen(filename, "rb");
    if (!f) { perror(filename); return; }
    char *data = NULL;
    long size = 0, got;
    do {
        data = realloc(data, size + 4096);
        got = fread(data + size, 1, 4096, f);
        size += got;
    } while (got == 4096);
    int failed = ferror(f);
    fclose(f);
    if (failed) perror(filename);
    else {
        if (command & 1) write_image(port, "ram", data, size);
        if (command & 2) write_image(port, "eeprom", data, size);
    }
    free(data);
}

void ShowEditPorts(void)
{
    char line[1024];
    printf("Serial search rules: %s\nNew rules (empty keeps them): ", search_rules);
    fflush(stdout);
    if (!fgets(line, sizeof line, stdin)) return;
    line[strcspn(line, "\r\n")] = 0;
    if (*line) set_rules(line);
}
