/* Stand-in for the PPJoy virtual joystick driver's PPJoyDLL.dll: each call prints one line with its arguments. */
#include <stdio.h>

#define SAY(...) (printf("PPJoy: " __VA_ARGS__), fflush(stdout))

int OpenJoystick(void) { SAY("OpenJoystick\n"); return 1; }
void CloseJoystick(void) { SAY("CloseJoystick\n"); }
void ClearJoysitckStatus(void) { SAY("ClearJoysitckStatus\n"); }
int SetDigitalPins(int pin, unsigned char state) { SAY("SetDigitalPins pin %d state %d\n", pin, state); return 1; }
int SetAnalogPins(int pin, long long state) { SAY("SetAnalogPins pin %d state %lld\n", pin, state); return 1; }
