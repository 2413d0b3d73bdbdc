; Placeholder effect for the AFLT Strobe lights (the real effect art is not part of this project).
[Library Effect]
Lifetime=5
Display Name=AFLT Strobe
[Properties]
Version=2
[Particle.0]
Color Start=255, 255, 255, 255
Color End=255, 255, 255, 255
