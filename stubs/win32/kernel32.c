/* Stand-in for the Windows kernel32 calls of dzHWdesktop's WindowManager, over Linux: the tick
   count from the boot clock, module handles from /proc/self/maps, the power status from
   /sys/class/power_supply. */
#include <dirent.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <time.h>

int GetTickCount(void)
{
	struct timespec t;
	clock_gettime(CLOCK_BOOTTIME, &t);
	return (int)(unsigned int)(t.tv_sec * 1000ULL + t.tv_nsec / 1000000);
}

/* A module's handle is its place among the files mapped into this process, from 1 (the program,
   for NULL); 0 when none fits. "x", "x.dll" and "x.so" find x and libx, with or without ".so..." after. */
int GetModuleHandleA(const char *name)
{
	char line[4096], last[4096] = "", want[256];
	FILE *maps = fopen("/proc/self/maps", "r");
	int count = 0, found = 0;
	const char *dot;
	if (!maps) return 0;
	if (name) {
		dot = strrchr(name, '.');
		snprintf(want, sizeof want, "%.*s", (int)(dot && (!strcasecmp(dot, ".dll") || !strcasecmp(dot, ".so")) ? dot - name : strlen(name)), name);
	}
	while (!found && fgets(line, sizeof line, maps)) {
		char *path = strchr(line, '/'), *base;
		if (!path) continue;
		path[strcspn(path, "\n")] = 0;
		if (!strcmp(path, last)) continue;
		snprintf(last, sizeof last, "%s", path);
		count++;
		base = strrchr(path, '/') + 1;
		if (!name) found = count;
		else {
			char lib[300];
			size_t n = strlen(want), l;
			snprintf(lib, sizeof lib, "lib%s", want);
			l = strlen(lib);
			if ((!strncasecmp(base, want, n) && (!base[n] || base[n] == '.')) || (!strncasecmp(base, lib, l) && (!base[l] || base[l] == '.')))
				found = count;
		}
	}
	fclose(maps);
	return found;
}

typedef struct {
	unsigned char ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
	int BatteryLifeTime, BatteryFullLifeTime;
} SYSTEM_POWER_STATUS;

static int read_value(const char *dir, const char *file, char *buf, int max)
{
	char path[512];
	FILE *f;
	snprintf(path, sizeof path, "/sys/class/power_supply/%s/%s", dir, file);
	if (!(f = fopen(path, "r"))) return 0;
	buf[0] = 0;
	if (fgets(buf, max, f)) buf[strcspn(buf, "\n")] = 0;
	fclose(f);
	return 1;
}

/* 255 where the machine doesn't tell (no mains or battery supply); lifetimes -1 (unknown). */
int GetSystemPowerStatus(SYSTEM_POWER_STATUS *ps)
{
	DIR *d = opendir("/sys/class/power_supply");
	struct dirent *e;
	char type[64], value[64];
	ps->ACLineStatus = ps->BatteryFlag = ps->BatteryLifePercent = 255;
	ps->Reserved1 = 0;
	ps->BatteryLifeTime = ps->BatteryFullLifeTime = -1;
	while (d && (e = readdir(d))) {
		if (e->d_name[0] == '.' || !read_value(e->d_name, "type", type, sizeof type)) continue;
		if (!strcmp(type, "Mains") && read_value(e->d_name, "online", value, sizeof value))
			ps->ACLineStatus = value[0] == '1';
		if (!strcmp(type, "Battery") && read_value(e->d_name, "capacity", value, sizeof value)) {
			int percent;
			if (sscanf(value, "%d", &percent) == 1) ps->BatteryLifePercent = percent;
		}
	}
	if (d) closedir(d);
	return 1;
}
