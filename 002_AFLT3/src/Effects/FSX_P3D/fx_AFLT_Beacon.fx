; Placeholder effect for the AFLT Beacon lights (the real effect art is not part of this project).
[Library Effect]
Lifetime=5
Display Name=AFLT Beacon
[Properties]
Version=2
[Particle.0]
Color Start=255, 255, 255, 255
Color End=255, 255, 255, 255
