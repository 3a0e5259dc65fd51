/* Stand-in for Windows' imm32.dll (the input method manager), built as libimm32.so beside the
 * program so that Mono finds it. There is no input context here: ImmGetContext answers 0, and
 * the other calls do nothing and report success. */
#include <stdint.h>

intptr_t ImmGetContext(intptr_t hWnd) { (void)hWnd; return 0; }
int ImmReleaseContext(intptr_t hWnd, intptr_t hIMC) { (void)hWnd; (void)hIMC; return 1; }
int ImmSetOpenStatus(intptr_t hIMC, int fOpen) { (void)hIMC; (void)fOpen; return 1; }
int ImmSetConversionStatus(intptr_t hIMC, int conversion, int sentence) { (void)hIMC; (void)conversion; (void)sentence; return 1; }
