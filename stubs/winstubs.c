/* Stand-in for the three Windows calls that have no equivalent here: gdi32 CreateRoundRectRgn and
 * user32 SetWindowRgn (MessageDialog's rounded corners) and user32 DestroyIcon (TowerScreen's drag
 * cursor). Windows Forms under Mono draws its own windows, so a region or icon handle means
 * nothing to it: these keep the calls harmless and report success. Built into libwinstubs.so
 * beside Game.exe; Game.exe.config maps gdi32 and user32 to it. */
int CreateRoundRectRgn(int left, int top, int right, int bottom, int w, int h) {
    (void)left; (void)top; (void)right; (void)bottom; (void)w; (void)h;
    return 1;
}
int SetWindowRgn(int window, int region, int redraw) { (void)window; (void)region; (void)redraw; return 1; }
int DestroyIcon(void *icon) { (void)icon; return 1; }
