' soma dos quadrados de 1 a N e classificacao do resultado
const N = 10
dim i as word
dim total as long
dim classe as byte
for i = 1 to N
    gosub acumula
next i
select case total mod 3
    case 0
        classe = 1
    case else
        classe = 3
        if total > 300 then classe = 2
end select
end

acumula:
total = total + i * i
return
