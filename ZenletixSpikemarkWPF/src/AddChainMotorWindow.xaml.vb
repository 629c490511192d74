' Sets the position scale of an existing Motor, either from one of two chain motor presets or from
' a typed value. The constructor keeps the motor, decodes two embedded images into byte arrays and
' checks the first preset. Choosing a preset in RadioButton_Checked fills the text box with that
' preset's scale and shows its image. BtnOk_OnClick reads only the text box, so the preset and any
' typed value reach the motor through the same path. It writes the value into the motor and sets
' DialogResult only when the text parses as a Double.
Imports System.Windows
Imports Zenletix.SpikemarkCore

Partial Public Class AddChainMotorWindow
    ''' <summary>
    ''' Preset scale for the cm2024 choice. It has no declared type, so the literal makes it a
    ''' Double. RadioButton_Checked converts it to text for the text box.
    ''' </summary>
    Private Const POSITION_SCALE_2024 = 29520.1623931624
    ''' <summary>
    ''' Preset scale for the cm2025 choice, handled the same way as the 2024 value.
    ''' </summary>
    Private Const POSITION_SCALE_2025 = 9400.29607698

    ''' <summary>
    ''' Base64 text of the image shown for the 2024 preset. The constructor decodes it once, and
    ''' RadioButton_Checked turns the bytes into an image source.
    ''' </summary>
    Private Const CM_2024_IMAGE = "iVBORw0KGgoAAAANSUhEUgAAADgAAABkCAYAAADTyvOSAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAABZSSURBVHhe3Vx7dBRVmv/denZ39TsPEvKABMJTUZEAKjPBxQGMr8XBMCPiY3XFx4jrHmd2j+4sI7Ljyo666sro6BmPODBHHVHPzjAqBxEzy+OgCAQSCIE8zKuT9Dvprq6uqrt/pKvsFOjo2OnZ9XdOnXTf796u+6vvu9/33Vv3hiCPqKurc7rd7n/2eDw3AJisqmp/KBR6OxwOP3bw4MF+a/1cgFgLxgtTp051l5WVfeh2uy8KhUJIJBLgeR4cxyEcDg/E4/Gru7u7D1rbfVPkjeCUKVOedDqdDwQCASQSiTillGEYRrLZbACAdDrdL4ri+X19fUPWtt8ErLVgPDBp0iSboii/HRoaYgVBWH3vvfeuSaVSj4dCIVmW5SUsy0LXdWcqleJTqdR71vb/51FYWPidgoIC6vV6N1tlXq93l9/vp16vl0qS1GaVf1Mw1oLxAKV0vqZpsNlsz1plHMe1AICmaQBQaJV/U4w7QUopYRjm+4SQQ1u3br0/WzZnzhzJ4XAso5RCVVVQSk9my3OBcSdYUlJyg6ZpRTabbYUsy1VGeV1dnU1RlN8xDDNVlmVQSgHg+TGNc4BxJ1heXv7WkiVLZvT19XWxLCv29fVJy5cvF4PB4Fuqqi4PBAIAQAVB+I9EIvGytf3/K7zyyiuvtLa2rq6qqvrtlClTqMPhoA6H46TH47ncWjdXGHcNZuPkyZNt+/bt+5WiKD8IBAIghLxdVFR0QTQa3W2tmyvklWBnZ+dL77zzDuvz+VBaWoqKiorThYWFmrVeLpGXQG8glUrdOTw8XA8Adrsd6XT60nA4PC8Wi2211s0V8qpBAA2qqkLXdVBKwTAMKKXfsVbKJfJNkBBCEI/HEYvFwDAMCBnfdDivBDNBH+FwGOFwGDzPg2GYcWWYb4IghGDWrFmYMWOGVTwuyCtBlmVBCIGmadB1HbquW6vkHHklqGkawehANLVJCKHWerlE3gkGg0H09/ejv78fw8PDSKfT354xOGHChPSCBQtQVVWFWbNmYcGCBaisrPz2aLCsrOxFr9ebqqioQEVFBex2Oy0oKBi3II98rskYePbZZ9+mlF6XTqchiuJrP/rRj35grZNL5FWDAOD3+/XLLrsMixYtQmlpadoqzzXyTnBkZOTttrY2vb+/HyMjI3ut8m8Ftm/f/m8HDx78T2v5eCDvGgSAgYEBoaOjA5TScfcBeSf4xz/+8dZgMPhga2vrXR9//PFaqzzXyDtBh8NxQ0NDA6699lrRZrN91yrPNfJOMJVKxXVdRzKZhKZpilWea+Sd4PHjx59ubm4OJhKJxNGjR7dY5d8KvPHGGw/t379/vbV8PJB3DR47dkxob28/7/Dhw/P2799fbpXnGnkn2NPTs4Hn+R+Gw+GreZ5/1CrPNfJOUFXVGddffz0aGhogSVKBVZ5r5J2gLMu9oVAIvb29iEajOX3ZeS7kneCZM2ceP3HixBFd19uampqetMq/Fdi6devDu3fv/oW1fDyQdw3u3LnTc/r06cuOHj26qLGxcZFVnmvknSDLso9NmTLlSlEUF7hcrn+0ynONvBNUFGXC4sWLsWzZMui6zlvluUbeCQ4NDbX09PSgs7MTvb2947L5Jxt5JxgMBje1tra+Rwg5GA6H/9Uq/1bg5Zdffnjnzp3fTi+6e/fuGa2trdcePnz42r17915jlecaeSeoadq/LFy4cP7EiRNrJEn6O6s818g7QVmWbfPmzUNtbS1YlpWs8lwj7wR7e3sPd3R0IBAI4NSpU81Wea6Rd4Jer3fT6dOnf0cp/SgSifzMKs818k6woaFBSSQSnwaDwabbbrstYpXnGnkn+N57713W1tb2/ebm5usaGxtvt8pzjbwTZBjm3qVLl86tqakplyTph1Z5rpF3golEgsyePRsXX3wxGIYZ9/uP+w2s6OrqOtra2oq+vj60tbXlfPukFXknKAjCLzo6Ol5WFOVDTdMetspzjbwTXLt2bTqdTn8Sj8ePrFq1KmSV5xp5J7hz585LWltbbzl8+PCaDz/8cMwO4PFA3gmyLHvHsmXLaqdPn+53Op3XW+W5Rt4JhkIhbtasWaitrYVxZmI8kXeC7e3tzYcOHUJLSwuamprGPRf92m9YX3/9dfbtt9+eNTIyMothmEKe5226rrNkdNsgy/M8A0DhOE7nOC7661//+kWj7X333bc8Go3OUxTlx26320YpfSqRSPQRQlSWZcEwjK5pWjpzxAA8z4NSOiyKYmdpaWnLI4888rVTu69EkFJKVq1ataSoqOjWsrKyqyRJ8mL0OA5EUYTNZgPHcSCEgOM4sCwLQRDQ39+vRaPRCQ899FAQo2+VdhFC/oYQAkVRjK1c5t5RY2slpdTcU6qqKhKJBAYHB/Xe3t7mWCz2e7/fv/WZZ545ZunmOfFnCd5zzz31lZWVj3k8njmRSATd3d1IpVIQRRGiKJrEAJib64yOsywLnuePV1ZWhlRVZdrb2xeqqsoqigJN00AIMdtkjhWAUnrWZ4Zh4HA4UFBQAI7j0NPTQ8Ph8AeSJK1/4YUX/sfs7DnwhQTvuuuu4uLi4s0lJSXf7+rqgqqq8Hq9YFnWvCmyyCBru6RRnt3R7F2+iqJAUZQxD4RSau5CROYkTDqdhq7rkGUZiUQC8XgcqqrC4XDA5XIhHo9TjuNeqaqq+ofHH388mun6GJyT4E033bTA4XBslyRpIs/zKCgoQDqdRiqVgqqqxjEcIKM1QohpYrquG1uVgazOGx03iBqdN9oZGs3eammYqEEwlUohkUhAlmUAgM/nAwDYbLa2qqqqq59++umzUr+zCDY0NCwLhULbfT6fY9asWeYNFEUxO2VoTRAEcBxnmlJ2Bw1NGgSyL1VVkU6nTY0aZLKJGZ9lWUYqlUIymcTIyAhkWTbbC4IAp9MJu90OQRAGqqqqLn/22WfHeOYxBNesWXNJS0vLLp/PZ587dy6i0aipMUNrHMeB4zhEo1Ekk0lEo1Gk02nzqWa8oUmaYRizLNt8Dc1aTVPXdXPjrCAIcDgcsNlsGBkZQTQahSzLpjUZDq20tBRerxe6rn82ffr02sceeyxgcDIJ3n777RM+/fTTw6qqlsybNw+pVOoss7Lb7YjH4+jq6sLg4CBisRiQ5SAMGEQMWTaxbGSbbjZhXdfPsgSPxwO/32/K0+k0WJYFy7JwOByorq6G2+2GLMvvb9u2bbmx0dY8N+HxeF7u6+tbUFFRcdYT1TQNsiyjt7cXLS0tCAQCUBTFdDRGB63m6HK5cNFFF2HevHm46KKLUF1dja6uLlx33XWYOXMmRFHE0NAQlixZgurqalRUVKCnp8e0AIM0RlfjEAqFoOs6eJ6Hqqqm3Pg7ceJEcBw35c033+w4cuTIYRgavOGGGxYdP378I1VVSVlZGex2O2w2GxiGgaZpCAaDiMVi6O3thaqqY0jBokFCCBYsWIB169ahtrYW+/btw3nnnQe/34+HH34Y06ZNwy233AIAePTRR1FaWoo77rgDALBv3z7ceOON5lg3LCfbjBmGgSRJ8Pv95ji02+2QJAmlpaWYM2cO2traempqaqY+8sgjMovRI6j/NTg4OJ3nedhsNnMMqKqKUCiEQCCAgYGBMSaTDeMpEkKwevVqPPfcc/B4PLjtttuwefNmnD59Gk1NTdA0DQ888IDZbmBgAGvWrDG/P/fcc2hqajKtxxj7mqaZpmmYp9vtBsdxAABRFCEIAlRVhd/vhyRJ7vb29s7jx48fYu65554SnuevlGUZWib2KIqCVCqF4eFh9PX1YXh42HyasGiMZsVEt9uNn/70pyCEYNOmTTh4cPRQ9a5du5BMJrFhwwacPPm5J1+5ciWCwSBIJrP5wx/+YJLIvoz7GNA0DYFAAEVFRWYdYxj19PTA7/cDwN8DADM0NHS1rutcMpmEqqqIx+NIJpOQZdn0oqlUaoytW4O8cXO73Q5RFIHRmTsAoLi4GE888QQ2btyIN998E6dOnTLbbdmyxdTO7t27EQ6HTfM0TDObqFGGzJiMRqPgOA7JZBJG/yORiJFp1a5atWoyA6AuGo1C0zSTjBFMY7EYUqkUkIlnBkkD2aZJCEEgEMBTTz0FTdOwfv167N+/H3v37sWKFSvw6aefYv369ViwYAEopWhsbMSOHTtQXFwMAHjrrbdMbem6DjXrjFO29gxQStHT0wO32410Og1VVaFm8tZwOAxJkkgkEllOrr766sPd3d0XdHR0wGazQRAEiKIIu92O4eFhxGKxMcSsNzvXmPT5fKiqqhodI4SAY1m0tLQgGo1i4cKFwOiOJ7jdbsycORMcx2HHjh1IJBKm1jC6p8a8n/W+yIy9qVOnIhgMQpIkiKIIp9OJmpoaFBQU4NixY6+S+vr68OnTp719fX3geR6Go3E4HKi2K3h5egd0CmiUQAOgU0CnBDoAjX7+Xcv6TkHMzxoF9KzvetZ349IBaBqFRik0HeZvqRodratT6JSOlumZ+hRQKItt0QoEwxFTKTabDZMnT0ZlZSWOHTt2mFxxxRX6qVOnyNDQkJmlGE+iws1jhaMDBBQMIWBAwRKAIQBDKFgQEPK5jCGjM2iGYLQeKEim/uh3o+2ozKg/+vsAoRSEUHCEgCF0VJapwzKf38PogwYGyw+WIBRPmNM2QRBQXl6OsrIynDlzZpDMmTOHBgIBRCIRM7fkeR5OpxNOpxM9PT0W8ySorKxAdXU1Pv74Y8iyjMsvvxzFxcX44IMPkEwmMWPGDKiqira2NsRiMdTU1ACje0XR3d2Niy++GJqmoaurCwzDmM7NMMlIJGIuZ2SnZdkmi8yE2O/3Q1EUCIJgXqWlpSguLkZ/f3+YlJSUjIyMjDhkWTZ/lOd5OBwO+P1+9Pf3j3HVhBDcfffdePDBB3HNNdfg1ltvxcqVKwEAsVgMTz75JH72s9GXRqlUCvfddx9eeOEFMAyDWCyGTz75BHV1dWbnDa+7d+9e..."
    ''' <summary>
    ''' Base64 text of the image shown for the 2025 preset. Convert.FromBase64String throws
    ''' FormatException on malformed text, so a bad string fails in the constructor, before the
    ''' window can be shown.
    ''' </summary>
    Private Const CM_2025_IMAGE = "iVBORw0KGgoAAAANSUhEUgAAADcAAABkCAYAAAAiwagfAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAACxMAAAsTAQCanBgAABU2SURBVHhe3Vx5kBzVef/162N6Zuc+9prdGUm7WknelSykFSChcFhIZR1gWThCHJbNYeTgAsokcYhzACEVKsZ2xUVRLoiKilEwICFsIAQLTMmyZTsWaxsh7a5We0p7zF5zn93T3S9/zHQzO5IMQrOTwK+qa2Zef6/n/d73ju/73nvNoIq4/vrrr/F6vd/mef5yVVW5TCbz24mJie8eO3bsrXLZSoAtT5gvrFmz5jabzfbTdDrdOjo6Ks7OzgqSJLXIsny7IAhcPB4/XJ7nUsGUJ8wHWltbfSaTaTCfz9umpqYUSmmMUuoxmUwMz/PI5/OglO4Oh8P7yvNeCkh5wnwglUrdHolEbNPT0+8Eg0F/IpHw+Xy+FbIsj8iyDEopZFn+19WrV/Plef/fw+fzveZwOKSWlpbm0vTa2trtDoeDut1uarVaqc1mW1t6/1JRFc2pqrqGEPL64ODgaGm62WzuY1kWqqpC0zSwLOspvX+pmHdygUDgKkpp/S233OLN5XJLy25vFwQBiqJA0zRwHNdXdv+SMO/kMpnMEwAeW7Zs2Yuzs7NtevrixYt3WCyWxzKZDFRVBcMwh2dnZ/vn5r40zDu5zs7O66LR6D/mcrnT0Wj0SgDo6OjYLorii6FQiM3n82BZ9rjP57utPO8nBvfee2/wyJEjPe3t7esWL16cdbvd1Gw2Szab7dHW1lZTuXwlUJV5DgD279/PTk5OZn7961+rb731ljmXy2WsVuu6mZmZ4+WylULVLJQDBw5Qp9PpC4VC6xVFgdPpnHA6nf8+PT0dLZetFOa9z+nYtGmTu6ur68ZUKgWLxQKr1RqcmZk5ceWVVy4vl60UqkYOwOpcLrdAVVVQSvU0SzKZXDlXrHKoGjlKKUMIgaIomJ2dhaqqYFkWmqaVi1YMVSOXz+cZhmEgSRIikYg+aYNSOm+DWtXIqaoKAPB4PLjssstgs9nKRSqOqpFjWRYMw0DTNGiaZpCdT1SNnCRJAABCCDRNMwYVhmGM0aXSqBo5RVGYXC6HUCiEqakpRKNRSJIERVE++X3Obrcrq1atgsvlwk033QS73Y5rr70WHMd98jXndrv/x+PxvNva2gpBELBkyRIQQs4Gg8GKx050zFuTOB+effbZValU6veUUhBC4HA46nbv3j1dLlcpVE1zKAweWjAYxPbt29HY2AiTyaSUy1QSVSUH4NTMzEz36dOnEY/He3bu3DlvRjOqTe6OO+7Ieb3etRzHZdxu95XzOQ2g2uRQsFTMIyMjjMPhmHd3q6rkDh482JDNZt/s7e01x2Kxd06ePCmUy1QSVSUnSVKgvb191QMPPAC/37+K4zh7uUwlUVVydrs9oSgKYrEYVFWlqVQqXy5TSVSV3NatW0+dOHHi+Xg8jv7+/hc6Ozvj5TKfaBw+fJg7dOhQojx9PlBVzQFAX1/f6u7ubvMrr7yyrfxepVFVcgcPHmzyer1vRyIRThCEV4eHh53lMpVEVcnl8/na+vp620MPPYSGhgZiNpvd5TKVRFXJ8TwfkmWZdnd3I5VKqYlEYrZcppKoKrmbbrop1Nvb+01FUdDf3/+3bW1t8zqwVNXlAYCuri5+bGws43A4zNddd92nyitgjhw5sq23t5fMzMz83XyG9VBtzb322msBURSHBwYGSFtbGxYuXBhsaWk5Wy5XKVRVc5IkOd1uN9m1axecTidUVZ3XBf6qkqupqRmZnp7ODgwMYGxsTPpUjZZbtmxJjIyMfDGdTiMWi93yqbMtu7q6+AMHDuQppVz5vUqjqprbv38/+5vf/OZvuru72RdffHEvpXRe/39eH14OQsjiFStWPNba2so0NDR8ZWRkJFAuU0lUlZyqqrzFYsHGjRths9lgMpnM5TKVRFXJMQwzPDExERsdHcXQ0FBiYmLiTLlMJVFVcjt37kxNTExcH41Gkclkbuzs7MyUy3yiQSnl9u3blz98+LC1/F6lUVXNdXV18U899dT3e3p6uImJiZ9SSj89FsrZs2dbV6xYcd/q1avR1NS0YWpqqnyjW0VRVXKSJEEQBKxfvx4Wi6X8dsVRVXKJROLMmTNnIuPj4xgcHMwMDAyMlMtUElUlt2fPnszZs2evmZmZyeXz+c+vX78+WS7zicfzzz+fnO/BBNV2Vvfv389GIpHv9/f3379y5co/XnPNNVcFAoFsuVylUNVmabPZmj/zmc/cv3btWjQ3N18miuKnZ7SMRCKE4zisW7cOTqcTtGSH23ygquRcLtf4yZMn4729vejq6sr29/cPlstUEhfd5x544AHn8PBwJyFkMc/zDpZlTcUoFsuyLCGEgBAisyxLGYZ5+9lnn/0tADz++OOuwcHBb8Tj8T/zer2b0un0UY7jDuVyOVkURaqqKgghkizLDMMwlGVZcBwnUUpDDoejx263Dz366KMXtcXvI5G75557LIlEYlcwGNzt9XrXi6LI5vN5aJoGQRBgNptBCAHLssZlsVhw/PjxFx5++OFbAeCVV15ZryjKr1iWhZ6XZVno2zZQ8BpAKQWl1NgjJssyotEoRkdHZyORyM8IIT/evHnzWzt37vzQzWN/ktzDDz/MxePxPYFA4B/MZnPdxMQEpqamAAAWiwUmkwksW1ja1guFYiEBwGQySZqmdXd0dNDh4eHGcDjcoKqqQU7PV5q/9Dn65jee5+HxeFBTU4NIJIKpqanTPM8/unfv3hf+1KaBC5K76667li1atOhHdrt9zfDwMERRhM1mO4eAXus69HSUFbx4dgAMw0A/S6BrD4W9YQZhTdOQz+ehV0Qmk0EikYAkSeB5Hk6nE5IkgVL6i2Aw+NXvfe975/ULz0vu9ttv3+5wOPYxDGN1uVywWq3I5XKQZdkohN6ENE1DsZ8Zta5/L21m+qU3t3w+D0KIsU0RRVL6pVdILpdDLpdDNps1LlVV4XQ6wbIseJ4P+/3+Hc8888wvy3mcQ27Hjh1fTSQSe+vq6ti2tjZks1lIkmQQ07VhZVU0inmYOQ2qooIygKZRqKoGyjBQNQqW5UDBYCiaRzj7AWlda3ql6OR06P+hp8uyjFQqhUwmA03TIEkSOI6DxWKB3W4HISQTCAS2Pv30078ofc4ccl/60pduHBwcfKW5uZldunQpotEoNE0ztMUSoNMaxTrbDIJi5tyauQDue3UMz//x420WKu4Rg8vlgs1mg6qqkCTJqJi6ujr4fD4oihJrbW29/IknnjCOzBgdZvfu3S39/f37WJZlvV4vxsbGjNrKZrPwII4HG3pxq+8MFlwEMQDQLtjlPxyapiEajWJoaAjd3d0Ih8NQVRWKokBVVUQiEUiSBLfb7Tx79uwLTz/9tGGz6uSYkZGRp+PxuN3j8RgZ9Ie0mZP41sIRNImF3a4XC61ChoiiKAiFQsbudn3ACYfDYBgGbrd79dGjR+/X5QkAbN++/fPT09MbzGYzZFnWj1lC0zTUsWncGxiHSD5+AS9Fc+dDIpEwugwhBLIsY3JyEl6vF5TSb99333126ORyudxfybIMlmWhKAry+Tzy+TzkXBZ3B0IQ2XNLd27KhVEhxc1BPB5HLpcz+p5OuL6+3h0Khe4EAPb+++8PxOPxfxsbG2MEQQDP88ZctdaZwMaG3JyHZvIUBya8GGjcgj8kbNCiY2hw28C3XAktcv6ltld7EuidLjzHarVi+/bt6OjogMvlwqpVq7BixQqwLIuVK1diwYIFqKurw7p165DL5dDZ2Yn29na0tLSgtbUVAwMDxnNlWYbL5QLP89CK01MwGMTs7GxTd3f3D9lgMHibJEnbzpw5A0EQDCFQinuXpOE2za32l6cacNt3DiIpA1ffsBMnFD/qA4vgvuarMF22A3LPIUCZ2zdf7Y7j1EwhzWKxYNu2bdiyZQsaGxvR1NSEoaEhiKKIQCCADRs2YNGiRdi2bRv6+/txww03wOfzAQCi0SgGBz+wtVVVBc/z4DjOMAZqa2uRy+VqFy9e/CJz8803vzA6Orqrt7cXdrsdPM+jpqYGDXYeP94wt5B5DXiz/i5Y3PVYvWYNDh54Gfd8fQ/+65HbsGPbRrCeIJgaD1Iv3AfQD+auO/afxas9hdUqhmEQCASQTqfBsiwEQYB+4lgQBAiCAIZhwLIsZmdn4XK5YLFYwDAMQqEQZmZmSkoE2Gw2NDQ0wGw2w2q1oqOjAxzH4fTp0w+QdDrdkUwWQhn6ZJ3NZtFsluc8BABYBsinY2hqbsabb/w3eJ5DLBZDjRKFfPx1SL9/GQwvQlx/55x8pQOKKIpIp9NAwfaEKIpwuVzwer0ghIDjOGOSr6mpAcuymJycRCgUmmPa6Shu34csy5BlGfF4HBzHQVGUtYRSGtBNmnw+D0mSkM/n4eDPNboJA9j6XgVLCO7+2t2462tfw8tP/hPWupLQktPgFl6B1IG/hDo9CH7JtUa+0qnAbDajvr4eO3fuhKZpcLvdRrMLBAJYtmwZOjo6cMUVV2D58uVoa2tDOp3GnXfeaRjSpdDLrSgKcrkckskk1MJJr3YiSZItl8sZlohuASjKuQ8Cy2HTQg6R576O//jmjXjpG1fjzy3vQXTXg/UugpaYBmOyId93GAxvBkhhfbFUc7qhfeLECWSzWfT390OWZXg8HmQyGcTjcSSTSYyPj2NoaAhHjhyBy+VCX18fHA7HBw8qQjfndJLZbBapVAqapjWwVqv1kVgshmw2axiyhBA0OkzYvHDu4qdl69+D2GuxcPW16Nz6ZXS0+OHYcC9YdzOIowFsbQu4wErwSz4HvnUd8t2HADWPAydiGAwXmrkoijhz5gysVisaGhpgtRaWDEZHR+F0Og3/jeM48DwPv98PABgbGzMKXgpCCERRNH6bTCYIgoBEIiGxAL6VyWR4RVGM9s4wDCSNYPdycY6ZxXoXgeaSUEbeBcMJUKf7AYZAnTwFAFBDvWA9C5A/9Q6oKkMZPgaA4sD7MQxFCuQsFguy2SxmZmYwPj4Onudhs9lgsVgMP4/neaNf9vb2Ynx8HLFYDCaTCdns3GAZz/Pg+YLFRSmFKIrQCl5HnBUE4SvZbNajW+C65rIKcM0CE+pqPvDXqCKBpiNgTDXQIqOguQS0yAhoagZa5Cy0eAhaeBhUzkIdOQYqF1ao9r8fw3AZOZ/PB5vNhra2NgiCAJfLhWJoATU1Naivr0dNTQ1isZjhsQuCcA45fXTVIYqi3jf7WJvNtiGdTi9FCTG1EM+ArDHYtOgDlbNOPxjdOWUIqJQCqfGApmZB7HUAwwCqDGLzAfkcaDYGANh/PIbhaIEcIQROpxNutxt2ux3pdBqJRMJwrTKZDGRZRiaTMVyb+vp6Y/4tb5aiKBp+IyEEZrNZt1x+zjQ1Nf311NTUd3TnkRRjIYQQ1JhF/OSWOrT7Li04vGPfMH4xOLdQlYA+eevzoslkgsvlQjqdRktLy92kvb39NZ7nKYptVise3FMUBZmchG++GUZSuqig0zmYD9sSJQElvbwovJ4EmqapjY2Nb5BDhw71Wa3Wo8Xzo0ZGWnhHCbpDKdzxk2kkLoFgpb0CphiLURRlTuyFUopkMgmLxfL2gQMHJgkKx7/+2W63QxAEoyb0T1mW8cuBKG7YN4bjk+daLR8FlfLnUBKA0hWhf/I8D0IIBEFAXV3d96Gf8J+dnR0MBoOrGYZZIssytGKQphTTCQkvvB9HfzgPbw2PBhsHcq41dF785x+iGItX5giBTq50hDSbzfD7/fqo+8577733CEpjKOvWrWuUJOm9yclJXzQaNUwaWoxi6dB/2808ltSaYTMRcIQBSwhYwoABBSEMCAqDJ0sY/Go4jWh2zuF3A3oT04oRL/35et/XUZq3dHS0WCxobm6GyWRCPp/PLFiwYOUbb7zRj/IA0ebNmz8XjUZ/Fg6H+Wg0ing8bvxBeX/8v4RuSTmdTvj9fpDi4Xqz2Xz/u++++6QuN+ck1MDAwPDll18+SCndLooi0detz6fBakP/b0IIeJ6H1+tFU1MT2OJrfkwm09tdXV1G/ATl5FAwd05cffXVQ7Isf5EQwthsNlitVrDFVw2U98UPQ/ko/HHBMAwEQYDNZjPCeRxXsH15np8NBoObe3p65mwIP4ccChb7+7t371YjkcjnUqkUBEGA3W6H0+mEw+GAKIoQBMEwl9ji4oduBKBYw7W1tVi4cCEymYzRT5iiFaT3tdLvpWn6xfO8MTn7/X74fD5YLBYj3lNbW0vXrFnz5b179x4r53HBdkYpZZ577rlnjh49evfvfvc75HI5w1PWrYJyLeoDAqUUkiTh1KlThozf74fHM/flUHpTK+/PpCwcr1cewzDGGkJDQwOWLVsGu93+5GOPPTanOeq4IDkU17CTyeRTU1NTe3p6ejA+Po7JyUkkk0nDTNM1p/9mGAaqqiKbzWJ4eBhXXXUVAODUqVOora01NKsXnBTD6Xq6Dv1e6ahttVrR2NiIFStWoLm5GYSQn3d2dm7p7Ow87zzzJ8mhqMEf/OAH35iamvpuNps16X+qxz10lDYrvbCvv/46zGYz2MKCBa644grE43GcPHkSlFJ4PB4sXrzYMB50wlrRcRYEARaLxXDD9N8ejwdWq/Wk3+9fv3HjxgtuJf5Qcjoef/zxyxKJxEvZbHaxbonrjmGp9kqbWjabRSQSQTabNVyYgYEBvPzyy5BlGUuXLsUXvvAFuFwuo2JQDB1IkgSr1QpCCOLxOCKRCARBgNPphMViec9sNn/+1ltvLSwWXgDnHVDOh3feeWdyz549P0okEs2ZTGZFOp1GPB6HVHyhhKZpSKVSiEQiCIfDSCQSxmBgMpnA8zympqbQ3d2NU6dOGbEan88HWrQJ0+m00SLy+TysVisopYjFYmAYBslkEhMTE8eWLFmyYdeuXeHyMpbjI2uuFO3t7f+SzWa/ZbFYWEopvF4vLBYLTp48qR/ZNJpsTU0NmOJLXnSN6Ba8rn1RFMEWl5r1wcPn8+Hmm29GOBxGT08Pent78+l0+kmz2fxIX1/f/O482rp166La2trDPM9Tu91O/X4/FUWRohBpp0U36qIuQojxXRRFunz5crp06dKEw+H4oclkaikvw7xi9erVSwOBwPVLly5teOihh1pdLpfG8zwlhFCGYWhxvfojXyaTiRbfskF5nqcPPvjgX7z00ksfex/0x2qWF8JnP/vZp5xO53pBEHiO46gsyyQcDptdLpfJ6XRqmqYhFAo5jh07VoNipGrTpk1pTdPymqalCSE0nU5jcnKSi8fj2j333NN8sdszSvG/l+Cd+3ljF0EAAAAASUVORK5CYII="

    ''' <summary>
    ''' Motor handed to the constructor. BtnOk_OnClick is the only place that writes to it, setting
    ''' Position.Scale.
    ''' </summary>
    Dim _mtr As Motor
    ''' <summary>
    ''' Decoded bytes are kept so that switching presets back and forth reuses them instead of
    ''' decoding the Base64 text again each time.
    ''' </summary>
    Dim _cm2024Img As Byte()
    Dim _cm2025Img As Byte()

    ''' <summary>
    ''' InitializeComponent has to run first, because it creates the named controls such as cm2024
    ''' that the last line of the constructor uses.
    ''' </summary>
    Sub New(mtr As Motor)
        InitializeComponent()

        ' The motor is stored before any event can fire, so it is already set by the time
        ' BtnOk_OnClick can run.
        Me._mtr = mtr
        ' Both images are decoded up front, so either preset can be shown at once without further
        ' work.
        Me._cm2024Img = Convert.FromBase64String(CM_2024_IMAGE)
        Me._cm2025Img = Convert.FromBase64String(CM_2025_IMAGE)
        ' Checking the first preset raises the WPF Checked event. A handler such as
        ' RadioButton_Checked reads the decoded byte arrays, so this line must come after the
        ' decoding above. It also gives the window its initial scale text and image.
        cm2024.IsChecked = True
    End Sub

    Private Sub BtnOk_OnClick(sender As Object, e As RoutedEventArgs)
        ' Double.TryParse uses the current culture. The text box was filled by an implicit
        ' Double-to-String conversion in that same culture, so an unedited default parses back.
        ' Empty or non-numeric text fails to parse. The handler then returns before
        ' DialogResult is set, so the window stays open and Scale keeps its old value.
        Dim scale As Double
        If Not Double.TryParse(PositionScaleTextBox.Text, scale) Then Return
        ' This is reached only after a successful parse. Any Double is accepted as is, including
        ' zero and negative values.
        Me._mtr.Position.Scale = scale
        ' In WPF, setting DialogResult closes a window opened with ShowDialog, and ShowDialog then
        ' returns True.
        DialogResult = True
    End Sub

    ''' <summary>
    ''' One handler serves both radio buttons. It ignores sender and reads the current states, so
    ''' the result is the same whichever button raised the event.
    ''' </summary>
    Private Sub RadioButton_Checked(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a Nullable(Of Boolean), and in an If test Nothing counts as False. If
        ' neither button is checked, the text box and the image keep what they already had.
        If cm2024.IsChecked Then
            ' The implicit Double-to-String conversion uses the current culture, matching the
            ' parse in BtnOk_OnClick. It replaces whatever the user had typed, so a custom value
            ' has to be entered after choosing a preset.
            PositionScaleTextBox.Text = POSITION_SCALE_2024
            ' A new ImageSourceConverter turns the stored bytes into an image source on every
            ' selection. ConvertFrom returns Object, and the assignment to Source depends on
            ' implicit conversion to ImageSource.
            ChainMotorIcon.Source = New Media.ImageSourceConverter().ConvertFrom(Me._cm2024Img)
        ElseIf cm2025.IsChecked Then
            ' The same steps as the 2024 branch, using the 2025 scale and image bytes.
            PositionScaleTextBox.Text = POSITION_SCALE_2025
            ' This builds a new image source from the 2025 bytes each time this preset is chosen.
            ChainMotorIcon.Source = New Media.ImageSourceConverter().ConvertFrom(Me._cm2025Img)
        End If
    End Sub
End Class
